/*
 * Holds one strategy parameter of type T at three levels: an overall value, values per category ID
 * and values per car ID. GetValue resolves them in priority order: car, then category, then
 * overall. GetCategoryValue and GetCarValue each look at a single level and fall back to the
 * constructor's default. The Add methods insert a key or overwrite an existing one. Clone copies
 * both dictionaries, and Equals and GetHashCode work from the overall value and the contents of
 * both dictionaries.
 */
namespace BrivoVik.Core.Definitions.DataContainers
{
    using System.Collections.Generic;

    public class StrategyParameterContainer<T>
    {
        #region Members

        /// <summary>
        /// myDefaultValue and myOverallValue both come from the constructor argument, and nothing
        /// in this class changes either one afterwards.
        /// </summary>
        private T myDefaultValue;
        private T myOverallValue;
        private Dictionary<string, T> myCategoryValues = new Dictionary<string, T>();
        private Dictionary<string, T> myCarValues = new Dictionary<string, T>();


        #endregion
        #region Constructors

        public StrategyParameterContainer(T aDefaultValue)
        {
            this.myDefaultValue = aDefaultValue;
            this.myOverallValue = aDefaultValue;
        }

        #endregion

        #region Public interfaces

        public void AddCategoryValue(string anID, T aValue)
        {
            this.AddValueToDictionary(this.myCategoryValues, anID, aValue);
        }

        public T GetCategoryValue(string anID)
        {
            if (this.myCategoryValues.ContainsKey(anID))
            {
                return this.myCategoryValues[anID];
            }
            else
            {
                return this.myDefaultValue;
            }
        }

        public T GetCarValue(string anID)
        {
            if (this.myCarValues.ContainsKey(anID))
            {
                return this.myCarValues[anID];
            }
            else
            {
                return this.myDefaultValue;
            }
        }

        /// <summary>
        /// Returns the live dictionary, so a caller's edits change this container directly.
        /// </summary>
        public Dictionary<string, T> GetCategoryValues()
        {
            return this.myCategoryValues;
        }

        public Dictionary<string, T> GetCarValues()
        {
            return this.myCarValues;
        }

        public void AddCarValue(string anID, T aValue)
        {
            this.AddValueToDictionary(this.myCarValues, anID, aValue);
        }

        /// <summary>
        /// Example: with car "7" set to 3, category "GT3" set to 2 and an overall value of 1, this
        /// returns 3 for car "7", 2 for any other car in "GT3", and 1 for a car with neither entry.
        /// </summary>
        public T GetValue(string aCategoryID, string aCarID, string aDriverID)
        {
            if (this.myCarValues.ContainsKey(aCarID))
            {
                return this.myCarValues[aCarID];
            }

            if (this.myCategoryValues.ContainsKey(aCategoryID))
            {
                return this.myCategoryValues[aCategoryID];
            }

            return this.myOverallValue;
        }

        /// <summary>
        /// A copy with its own car and category values, so a value added to one does not reach
        /// the other.
        /// </summary>
        public StrategyParameterContainer<T> Clone()
        {
            // MemberwiseClone copies the default and overall values (only references, if T is a
            // reference type) and would share the dictionaries. Both dictionaries are therefore
            // replaced with new ones holding the same keys and values.
            StrategyParameterContainer<T> copy = (StrategyParameterContainer<T>)this.MemberwiseClone();
            copy.myCategoryValues = new Dictionary<string, T>(this.myCategoryValues);
            copy.myCarValues = new Dictionary<string, T>(this.myCarValues);
            return copy;
        }

        #endregion

        #region Helpers

        private void AddValueToDictionary(Dictionary<string, T> aDictionary, string anID, T aValue)
        {
            // Overwrites an existing key instead of calling Add, so repeating an ID never throws
            // for a duplicate; a null ID makes Dictionary throw ArgumentNullException.
            if (aDictionary.ContainsKey(anID))
            {
                aDictionary[anID] = aValue;
            }
            else
            {
                aDictionary.Add(anID, aValue);
            }
        }

        #endregion

        #region Comparison

        public override bool Equals(object obj)
        {
            // Compares the overall value and both dictionaries; myDefaultValue takes no part in
            // the comparison.
            StrategyParameterContainer<T> comparable = (StrategyParameterContainer<T>)obj;

            // Compare simple values
            if (!this.myOverallValue.Equals(comparable.myOverallValue))
            {
                return false;
            }

            // compare different list sizes
            if (this.myCarValues.Count != comparable.myCarValues.Count)
            {
                return false;
            }

            if (this.myCategoryValues.Count != comparable.myCategoryValues.Count)
            {
                return false;
            }

            // compare contents of the car dictionaries
            foreach (string anId in this.myCarValues.Keys)
            {
                // Once the counts are equal, finding every key of this dictionary in the other
                // proves the key sets match. Each value is then compared by calling Equals on the
                // other container's value.
                if (!comparable.myCarValues.ContainsKey(anId))
                {
                    return false;
                }
                else
                {
                    if (!comparable.myCarValues[anId].Equals(this.myCarValues[anId]))
                    {
                        return false;
                    }
                }
            }

            // compare contents of the category dictionaries
            foreach (string aCategoryId in this.myCategoryValues.Keys)
            {
                if (!comparable.myCategoryValues.ContainsKey(aCategoryId))
                {
                    return false;
                }
                else
                {
                    if (!comparable.myCategoryValues[aCategoryId].Equals(this.myCategoryValues[aCategoryId]))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        public override int GetHashCode()
        {
            // Builds one string from the overall value, followed by each car ID and its value,
            // then each category ID and its value, in the dictionaries' enumeration order, and
            // hashes that string.
            string toHash = "";
            toHash += myOverallValue.ToString();

            foreach (string carId in this.myCarValues.Keys)
            {
                toHash += carId + this.myCarValues[carId];
            }

            foreach (string categoryId in this.myCategoryValues.Keys)
            {
                toHash += categoryId + this.myCategoryValues[categoryId];
            }

            return toHash.GetHashCode();
        }

        #endregion
    }
}
