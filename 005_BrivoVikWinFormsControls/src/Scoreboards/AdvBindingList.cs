/*
 * Keeps a master list of data containers next to a visible subset that is filtered and sorted, and
 * exposes that subset to WinForms data binding. Items added while change events are raised are
 * copied into OriginalList by OnListChanged. Each filter, whether the Filter text or the
 * ApplyDoubleFilter predicates, rebuilds the visible list from OriginalList with events turned
 * off. It then re-sorts with the last SortProp and raises a single Reset. GetItemProperties
 * expands collection properties into one column per element index, and sort and find resolve names
 * containing '[' to those columns. Sorting works out an order from key snapshots, then swaps items
 * into place by ItemID. The sort direction and sort string can be saved to and loaded from XML.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

using BrivoVik.Core.Definitions;
using BrivoVik.WinFormsControls.Filtering;

using System.ComponentModel;
using BeldeVel.Core.NETStandard;
using System.Text.RegularExpressions;
using BeldeVel.Core;
using BeldeVel.ProjectFramework.Definitions;
using System.Linq;
using System.Reflection;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    /// <summary>
    /// Two lists are kept in step. The inherited Items are what a bound control shows, while
    /// myOriginalList holds every item added and is the source for each filter rebuild. Code that
    /// clears or refills the visible list without wanting OriginalList touched must set
    /// RaiseListChangedEvents to false first, because OnListChanged is where additions are copied
    /// into OriginalList.
    /// </summary>
    public class AdvBindingList<T> : BindingList<T>, ITypedList, IBindingListView where T : IIdentifiableDataContainer
    {


        private int myListIndex;

        /// <summary>
        /// Name of the property ApplySortCore falls back to when it is handed a null descriptor;
        /// empty when the parameterless constructor is used.
        /// </summary>
        private string myDefaultSortString = "";
        /// <summary>
        /// Last name passed to ApplySort, kept even when no matching property was found;
        /// RefreshSort and SaveToXML reuse it.
        /// </summary>
        private string myCurrentSortString = "";

        /// <summary>
        /// Snapshot of sort keys built in ApplySortCore and cleared again at the end of each sort.
        /// </summary>
        private List<SortStructure> sortedList;
        private bool isSortedValue;
        private ListSortDirection sortDirectionValue;
        private PropertyDescriptor sortPropertyValue;
        private bool isCustomSort;

        /// <summary>
        /// Every item added through the list, in arrival order; filters read from here so that
        /// hidden items can be shown again.
        /// </summary>
        private List<T> myOriginalList = new List<T>();


        /// <summary>
        /// When true, categorized items without a manual override are no longer force-included by
        /// ApplyDoubleFilter just because their SortCategory is above zero.
        /// </summary>
        public bool FilterAllSortCategoies { get; set; } = false;


        public string SortString => myCurrentSortString;

        /// <summary>
        /// Null when the parameterless constructor was used; the OrderBy calls in ApplySortCore are
        /// then given a null comparer.
        /// </summary>
        protected IDirectionalComparer myComparer;
        private ListSortDirection mySortDirection;

        /// <summary>
        /// Setting this also pushes the direction into myComparer, so the comparer and the list
        /// agree on it; assigning mySortDirection directly, as LoadFromXML does, skips that step.
        /// </summary>
        public ListSortDirection SortDirection
        {
            get { return mySortDirection; }
            set
            {
                mySortDirection = value;
                if (myComparer != null)
                    myComparer.Direction = mySortDirection;
            }
        }

        /// <summary>
        /// When set, property lookups and reflection use this type instead of T.
        /// </summary>
        private Type _customItemType;

        /// <summary>
        /// Leaves myComparer null and both sort strings empty.
        /// </summary>
        public AdvBindingList()
        {

        }

        /// <summary>
        /// Starts with a DefaultScoreboardSorter set to ascending; mySortDirection's default value
        /// is Ascending as well, so the two agree.
        /// </summary>
        public AdvBindingList(string aDefaultSortString)
        {
            myComparer = new DefaultScoreboardSorter(ListSortDirection.Ascending);
            myDefaultSortString = aDefaultSortString;
            myCurrentSortString = aDefaultSortString;
        }

        /// <summary>
        /// GetItemProperties uses the template to size collection columns while OriginalList is
        /// still empty.
        /// </summary>
        public AdvBindingList(string aDefaultSortString, T aTemplateDataContainer)
            : this(aDefaultSortString)
        {
            myTemplateDataContainer = aTemplateDataContainer;
        }

        public AdvBindingList(string aDefaultSortString, T aTemplateDataContainer, Type customItemType)
            : this(aDefaultSortString, aTemplateDataContainer)
        {
            _customItemType = customItemType;

        }

        /// <summary>
        /// Frees per-item resources through ResetList and empties both lists; items can be added
        /// again afterwards.
        /// </summary>
        public void Destructor()
        {
            ResetList();
        }


        private T myTemplateDataContainer;

        public T TemplateDataContainer
        {
            get { return myTemplateDataContainer; }
            set { myTemplateDataContainer = value; }
        }

        /// <summary>
        /// Does not set SortDirection, so the list starts at Ascending while the supplied comparer
        /// keeps whatever Direction it already has.
        /// </summary>
        public AdvBindingList(IDirectionalComparer aComparer, string aDefaultSortString, T aTemplateDataContainer)
        {
            myComparer = aComparer;
            myDefaultSortString = aDefaultSortString;
            myCurrentSortString = aDefaultSortString;
            myTemplateDataContainer = aTemplateDataContainer;
        }

        /// <summary>
        /// Sets the direction through the property, which also writes it into the supplied
        /// comparer.
        /// </summary>
        public AdvBindingList(IDirectionalComparer aComparer, string aDefaultSortString, ListSortDirection aDefaultSortDirection)
        {
            myComparer = aComparer;
            myDefaultSortString = aDefaultSortString;
            myCurrentSortString = aDefaultSortString;
            SortDirection = aDefaultSortDirection;
        }

        #region ITypedList Members
        /// <summary>
        /// Snapshot of one item's sort keys, so the comparers work on plain values rather than on
        /// the live items while those are being moved.
        /// </summary>
        public class SortStructure
        {
            public object ItemID { get; set; }

            public object SortValue { get; set; }
            public object SecondarySortValue { get; set; }

            public int SortCategory { get; set; }

            public SortStructure(object anItemID, object aSortValue, object aSecondarySortValue, int aSortCategory)
            {
                ItemID = anItemID;
                SortValue = aSortValue;
                SecondarySortValue = aSecondarySortValue;
                SortCategory = aSortCategory;
            }

        }
        /// <summary>
        /// Builds the column set a bound grid sees. Non-browsable properties are dropped, and
        /// collection-typed properties are replaced by one ListItemDescriptor per element index.
        /// The column count is the largest collection size in OriginalList, ignoring null
        /// collections: sizes 2, 5 and null give indices 0 to 4. With an empty OriginalList the
        /// template container's collection sizes are used instead, and with neither, collection
        /// properties produce no columns.
        /// </summary>
        public PropertyDescriptorCollection GetItemProperties(PropertyDescriptor[] listAccessors)
        {
            PropertyDescriptorCollection originalProperties = TypeDescriptor.GetProperties(GetItemType());
            List<PropertyDescriptor> filteredProperties = new List<PropertyDescriptor>(originalProperties.Count);
            List<PropertyDescriptor> filteredCollectionProperties = new List<PropertyDescriptor>();
            List<object> collectionItemElements = new List<object>();
            foreach (PropertyDescriptor descriptor in originalProperties)
            {

                bool browsable = true;
                // A property without a BrowsableAttribute counts as browsable.
                Attribute attrib = descriptor.Attributes[typeof(BrowsableAttribute)];

                if (attrib != null)
                    browsable = ((BrowsableAttribute)attrib).Browsable;

                if (browsable)
                {
                    if (typeof(ICollection).IsAssignableFrom(descriptor.PropertyType))
                    {
                        filteredCollectionProperties.Add(descriptor);
                    }
                    else
                    {
                        filteredProperties.Add(descriptor);
                    }
                }
            }

            // Real data takes precedence over the template, so the columns follow the widest
            // collection currently held.
            if (OriginalList.Count > 0)
            {
                // DefaultIfEmpty(0) keeps Max from throwing when every item's collection is null;
                // a maximum of 0 adds no columns for that property.
                foreach (PropertyDescriptor descriptor in filteredCollectionProperties)
                {
                    //then we must create a new property descriptor depending on the values in here.
                    int numItemsInCollection = (from b in OriginalList.Select(item => new { item, collection = descriptor.GetValue(item) })
                                                where b.collection != null
                                                select ((ICollection)b.collection).Count).DefaultIfEmpty(0).Max();

                    // Element type for the generated columns: the first generic argument, the
                    // element type of one of two known non-generic list types, or string
                    // otherwise.
                    Type itemType = null;
                    if (typeof(ICollection).IsAssignableFrom(descriptor.PropertyType))
                    {
                        if (descriptor.PropertyType.IsGenericType)
                        {
                            Type[] types = descriptor.PropertyType.GetGenericArguments();
                            if ((types).Count() > 0)
                            {
                                itemType = types[0];
                            }
                            else
                            {
                                itemType = typeof(string);
                            }
                        }
                        else
                        {
                            if (typeof(List<TimeDataType>).IsAssignableFrom(descriptor.PropertyType))
                            {
                                itemType = typeof(TimeDataType);
                            }
                            else if (descriptor.PropertyType == typeof(SectorList2))
                            {
                                itemType = typeof(SectorCorrelationItem);
                            }
                            else
                            {
                                itemType = typeof(string);
                            }

                        }
                    }
                    else
                    {
                        itemType = typeof(string);
                    }

                    // Each generated column receives the source descriptor, its element index i,
                    // the element type and a copy of the collection property's attributes.
                    if (numItemsInCollection > 0)
                    {
                        for (int i = 0; i <= numItemsInCollection - 1; i++)
                        {

                            //add an item descriptor for each field 
                            List<Attribute> attribs = new List<Attribute>();
                            foreach (Attribute attrib in descriptor.Attributes)
                            {
                                attribs.Add(attrib);
                            }
                            filteredProperties.Add(new ListItemDescriptor(descriptor, i, itemType, attribs.ToArray()));
                        }
                    }
                }
            }
            else if (myTemplateDataContainer != null)
            {

                // Only the template is consulted here, so its collection sizes fix the column
                // count until real items arrive.
                foreach (PropertyDescriptor descriptor in filteredCollectionProperties)
                {
                    int numItemsInCollection = ((ICollection)descriptor.GetValue(myTemplateDataContainer)).Count;

                    Type itemType = null;
                    if (typeof(ICollection).IsAssignableFrom(descriptor.PropertyType))
                    {
                        if (descriptor.PropertyType.IsGenericType)
                        {
                            Type[] types = descriptor.PropertyType.GetGenericArguments();
                            if ((types).Count() > 0)
                            {
                                itemType = types[0];
                            }
                            else
                            {
                                itemType = typeof(string);
                            }
                        }
                        else
                        {
                            if (typeof(List<TimeDataType>).IsAssignableFrom(descriptor.PropertyType))
                            {
                                itemType = typeof(TimeDataType);
                            }
                            else if (descriptor.PropertyType == typeof(SectorList2))
                            {
                                itemType = typeof(SectorCorrelationItem);
                            }
                            else
                            {
                                itemType = typeof(string);
                            }
                        }
                    }
                    else
                    {
                        itemType = typeof(string);
                    }

                    if (numItemsInCollection > 0)
                    {
                        for (int i = 0; i <= numItemsInCollection - 1; i++)
                        {
                            //add an item descriptor for each field
                            List<Attribute> attribs = new List<Attribute>();
                            foreach (Attribute attrib in descriptor.Attributes)
                            {
                                attribs.Add(attrib);
                            }
                            filteredProperties.Add(new ListItemDescriptor(descriptor, i, itemType, attribs.ToArray()));
                        }
                    }

                }

            }
            return new PropertyDescriptorCollection(filteredProperties.ToArray());
        }

        /// <summary>
        /// Returns an empty name for every accessor.
        /// </summary>
        public string GetListName(PropertyDescriptor[] listAccessors)
        {
            return "";
        }


        #endregion

        #region Sorting

        /// <summary>
        /// Repeats the last requested sort with the current SortDirection, for example after item
        /// values have changed.
        /// </summary>
        public void RefreshSort()
        {

            ApplySort(myCurrentSortString);
        }

        /// <summary>
        /// Uses the stored mySortDirection instead of a direction supplied by the caller.
        /// </summary>
        public void ApplySort(string propertyName)
        {
            ApplySort(propertyName, mySortDirection);
        }


        /// <summary>
        /// Type used for every property lookup during sorting, finding and filtering.
        /// </summary>
        private Type GetItemType()
        {
            if (_customItemType == null)
                return typeof(T);
            return _customItemType;
        }







        /// <summary>
        /// Resolves a sort name to a descriptor and sorts the visible items. The name is stored
        /// first, so RefreshSort repeats it even if it cannot be resolved now. A plain property of
        /// the item type is used directly. A name containing '[' is looked up among
        /// GetItemProperties' element columns. Any other unknown name leaves the order unchanged.
        /// The direction argument is not stored in SortDirection.
        /// </summary>
        public void ApplySort(string propertyName, System.ComponentModel.ListSortDirection direction)
        {
            isCustomSort = false;
            myCurrentSortString = propertyName;
            PropertyDescriptor prop = TypeDescriptor.GetProperties(GetItemType())[propertyName];
            if (prop == null)
            {
                //so we have to split up
                if (propertyName.Contains("["))
                {

                    string sortPropertyName = propertyName.Substring(0, propertyName.LastIndexOf("["));
                    PropertyDescriptor prop2 = TypeDescriptor.GetProperties(GetItemType())[sortPropertyName];
                    // Looks up the full name, brackets included, among the generated element
                    // columns; a null result makes ApplySortCore fall back to the default sort
                    // string.
                    PropertyDescriptor prop3 = this.GetItemProperties(null)[propertyName];
                    ApplySortCore(prop3, direction);
                }
                return;
            }


            ApplySortCore(prop, direction);
        }




        /// <summary>
        /// Last descriptor that was actually sorted on; filter rebuilds pass it back to
        /// ApplySortCore so the visible list keeps its order.
        /// </summary>
        protected PropertyDescriptor SortProp { get; set; }

        /// <summary>
        /// Orders the visible items by prop, then by SecondarySortID and then by ItemID; items
        /// implementing ICategorizedSortItem are grouped by SortCategory first. The order is worked
        /// out on SortStructure snapshots and then applied by swapping items in place, so the list
        /// instance and the item references stay the same. A property whose type does not implement
        /// IComparable is recorded in SortProp but not sorted on.
        /// </summary>
        protected override void ApplySortCore(PropertyDescriptor prop, ListSortDirection direction)
        {
            // A null descriptor, such as a first sort at start-up or a filter rebuild before any
            // sort, falls back to the property named by myDefaultSortString; if no such property
            // exists, nothing happens.
            if (prop == null)
            {
                //Standard title sorting at application start, part2 
                foreach (PropertyDescriptor descriptor in TypeDescriptor.GetProperties(GetItemType()))
                {
                    if (descriptor.Name == myDefaultSortString)
                    {
                        prop = descriptor;
                    }
                }
                if (prop == null)
                    return;
            }

            SortProp = prop;

            sortedList = new List<SortStructure>();


            // The check looks up the IComparable interface by name on the property's declared
            // type.
            if (prop.PropertyType.GetInterface("IComparable") != null)
            {
                sortPropertyValue = prop;
                sortDirectionValue = direction;

                if (sortPropertyValue != null)
                {
                    // Items without categories get category 0, so every snapshot carries a
                    // category value.
                    if (typeof(ICategorizedSortItem).IsAssignableFrom(GetItemType()))
                    {
                        foreach (T item in Items)
                        {
                            SortStructure sortContainer = new SortStructure(item.ItemID, prop.GetValue(item), item.SecondarySortID, ((ICategorizedSortItem)item).SortCategory);
                            sortedList.Add(sortContainer);

                        }
                    }
                    else
                    {
                        foreach (T item in Items)
                        {
                            SortStructure sortContainer = new SortStructure(item.ItemID, prop.GetValue(item), item.SecondarySortID, 0);
                            sortedList.Add(sortContainer);

                        }
                    }
                }



                // The category ordering uses an intComparer that is given the list's
                // SortDirection; value, secondary key and ItemID use myComparer.
                if (sortedList.Count > 1)  //if one item only no need to sort
                {
                    if (typeof(ICategorizedSortItem).IsAssignableFrom(GetItemType()))
                    {
                        sortedList = ((sortedList.OrderBy(x => x.SortCategory, new intComparer() { Direction = SortDirection })
            .ThenBy(x => x.SortValue, myComparer)
            .ThenBy(x => x.SecondarySortValue, myComparer)
            .ThenBy(x => x.ItemID, myComparer)).ToList());
                    }
                    else
                    {
                        sortedList = ((sortedList.OrderBy(x => x.SortValue, myComparer)
            .ThenBy(x => x.SecondarySortValue, myComparer).ThenBy(x => x.ItemID, myComparer)).ToList());
                    }

                }

                T tempItem = default(T);
                FindContainer tempFindContainer = null;

                // Reverses the result according to the direction argument, after OrderBy and
                // regardless of the Direction the comparers hold.
                if (direction == ListSortDirection.Descending)
                {
                    sortedList.Reverse();
                }
                object previousItem = null;
                int secondaryIndex = 0;
                // Pairs each visible item with its current ItemID in visible order; entries are
                // swapped together with the items below so that indices found in it stay valid.
                List<FindContainer> findContainers = BuildFindDictionary(TypeDescriptor.GetProperties(GetItemType())["ItemID"]);

                // Walks the target positions in sorted order. With visible IDs B, A, C sorted to
                // A, B, C: at i = 0, A is found at index 1 and swapped in, giving A, B, C; at i =
                // 1 and i = 2 the found index equals i and nothing moves.
                for (int i = 0; i <= this.Count - 1; i++)
                {
                    // Adjacent equal ItemIDs in the snapshot are duplicate keys, and
                    // secondaryIndex tells FindCore2 to skip occurrences already placed. With IDs
                    // X, Y, X sorted to X, X, Y, i = 0 takes the first X at index 0, and i = 1
                    // skips it and swaps in the X at index 2.
                    if ((object.Equals(previousItem, sortedList[i].ItemID)))
                    {
                        secondaryIndex++;
                    }
                    else
                    {
                        secondaryIndex = 0;
                    }

                    int newIndex = FindCore2(findContainers, sortedList[i].ItemID, secondaryIndex);
                    // A result of -1, meaning the key was not found or was null, never causes a
                    // move. The swap is repeated in findContainers so later searches see the list
                    // as it is now.
                    if ((newIndex != i) & newIndex > 0)
                    {
                        //Get the item to move 
                        tempItem = this[i];
                        //move the items
                        this[i] = this[newIndex];
                        this[newIndex] = tempItem;
                        //move the find container 
                        tempFindContainer = findContainers[i];
                        findContainers[i] = findContainers[newIndex];
                        findContainers[newIndex] = tempFindContainer;
                    }
                    previousItem = sortedList[i].ItemID;

                }
                // The snapshot is only needed while the sort runs.
                sortedList.Clear();
                isSortedValue = true;
            }
        }

        /// <summary>
        /// Returns the index of the (findCounter + 1)-th container whose key has the same ToString
        /// text as key, or -1. Because text is compared, keys of different types with the same text
        /// match, such as the int 7 and the string "7".
        /// </summary>
        private int FindCore2(List<FindContainer> findContainers, object key, int findCounter)
        {
            int FindCounterVar = 0;
            if (key == null)
            {
                return -1;
            }

            string str = key.ToString();

            for (int i = 0; i < findContainers.Count; i++)
            {
                if (findContainers[i].KeyValue.ToString() == str)
                {
                    if (FindCounterVar < findCounter)
                    {
                        FindCounterVar += 1;
                    }
                    else
                    {
                        return i;
                    }
                }
            }
            return -1;
        }

        /// <summary>
        /// Reads the key value of every visible item, in visible order. A plain property of the
        /// item type is read directly. For a name like "Values[2]", the number between the last
        /// brackets selects element 2 of the collection property "Values". A name that is neither
        /// gives an empty list.
        /// </summary>
        private List<FindContainer> BuildFindDictionary(System.ComponentModel.PropertyDescriptor prop)
        {
            List<FindContainer> findList = new List<FindContainer>();
            var propInfo = GetItemType().GetProperty(prop.Name);
            
            T o = default(T) ;
            if (propInfo == null)
            {
                if (prop.Name.Contains("["))
                {
                    // The index is parsed from the text between the last '[' and the last ']', so
                    // "A[3]" gives 3; a non-numeric index makes int.Parse throw a FormatException.
                    int listNumber = int.Parse(prop.Name.Substring(prop.Name.LastIndexOf("[") + 1, prop.Name.LastIndexOf("]") - prop.Name.LastIndexOf("[") - 1));
                    string sortPropertyName = prop.Name.Substring(0, prop.Name.LastIndexOf("["));
                    propInfo = GetItemType().GetProperty(sortPropertyName);
                    for (int i = 0; i <= this.Count - 1; i++)
                    {
                        o = this.Items[i];
                        object castValue = ((System.Collections.IList)propInfo.GetValue(o, null))[listNumber];
                        FindContainer findContainer = new FindContainer(o, castValue);
                        findList.Add(findContainer);
                    }
                }
            } else
            {
                for (int i = 0; i <= this.Count - 1; i++)
                {
                    o = this.Items[i];
                    object castValue = propInfo.GetValue(o, null);
                    FindContainer findContainer = new FindContainer(o, castValue);
                    findList.Add(findContainer);
                }
            }

            return findList;
        }


        /// <summary>
        /// Finds the index of the item whose property value equals the key, carrying on past the first findCounter matches.
        /// </summary>
        public int Find(string prop, object key, int findCounter)
        {
            // The lookup ignores case and includes the generated element columns; an unknown name
            // returns -1.
            PropertyDescriptor pdFind = GetItemProperties(null).Find(prop, true);
            if (pdFind == null)
            {
                return -1;
            }
            return this.FindCore(pdFind, key, findCounter);
        }


        /// <summary>
        /// Scans the visible items in order and returns the index of the match reached after
        /// skipping findCounter earlier matches, so findCounter 1 returns the second match. Unlike
        /// FindCore2, this uses object.Equals, so the key must have the same type as the value: a
        /// boxed int 3 does not equal a boxed long 3. A null key gives -1.
        /// </summary>
        protected int FindCore(PropertyDescriptor prop, object key, int findCounter)
        {
            int FindCounterVar = 0;
            var propInfo = GetItemType().GetProperty(prop.Name);

            T o = default(T);

            // Element columns are not real properties of the item type, so the index is parsed
            // from the name and the element at that index of the collection property is compared.
            if ((propInfo == null) && (prop.Name.Contains("[")))
            {
                int listNumber = int.Parse(prop.Name.Substring(prop.Name.LastIndexOf("[") + 1, prop.Name.LastIndexOf("]") - prop.Name.LastIndexOf("[") - 1));
                string sortPropertyName = prop.Name.Substring(0, prop.Name.LastIndexOf("["));
                propInfo = GetItemType().GetProperty(sortPropertyName);
                if (key != null)
                {
                    for (int i = 0; i <= this.Count - 1; i++)
                    {
                        o = this.Items[i];
                        if (object.Equals(((System.Collections.IList)propInfo.GetValue(o, null))[listNumber], key))
                        {
                            if (FindCounterVar < findCounter)
                            {
                                FindCounterVar++;
                            }
                            else
                            {
                                return i;
                            }
                        }
                    }
                  }
            }
            // Reached for plain properties, and also after an element search that found nothing.
            // In that case propInfo now refers to the collection property itself, and the skip
            // counter continues from where it stopped.
            if (key != null)
            {
                for (int i = 0; i <= this.Count - 1; i++)
                {
                    o = this.Items[i];
                    if (object.Equals(propInfo.GetValue(o, null), key))
                    {
                        if (FindCounterVar < findCounter)
                        {
                            FindCounterVar++;
                        }
                        else
                        {
                            return i;
                        }
                    }
                }
            }
            return -1;
        }

        #endregion

        #region IBindingListView Members


        /// <summary>
        /// Multi-column sorting is not supported: this overload does nothing, SortDescriptions is
        /// null and SupportsAdvancedSorting is false.
        /// </summary>
        public void ApplySort(ListSortDescriptionCollection sorts)
        {
        }

        public ListSortDescriptionCollection SortDescriptions
        {
            get
            {
                return null;
            }
        }

        public bool SupportsAdvancedSorting
        {
            get
            {
                return false;
            }
        }

        #endregion

        #region Filter by property

        /// <summary>
        /// Shows every item of OriginalList again and re-sorts with SortProp. Events are off during
        /// the rebuild, so the re-added items are not copied into OriginalList a second time, and
        /// bound controls receive a single Reset at the end. The Filter text is left unchanged.
        /// </summary>
        public void ApplyNoFilter()
        {
            RaiseListChangedEvents = false;
            this.Clear();
            foreach (T item in myOriginalList)
            {
                this.Add(item);
            }
            ApplySortCore(SortProp, SortDirection);
            RaiseListChangedEvents = true;
            this.OnListChanged(new System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1));
        }

        /// <summary>
        /// The stored predicates start out accepting everything; RefreshDoubleFilter reapplies
        /// whatever was last passed to ApplyDoubleFilter.
        /// </summary>
        private Func<T, bool> myCarFilterFunc = (x => true);
        private Func<T, bool> myCategoryFilterFunc = (x => true);

        private bool myShowClassLeader = true;
        private bool myShowPlatinum=true;
        private bool myShowGold=true;
        private bool myShowSilver=true;
        private bool myShowBronze=true;
        /// <summary>
        /// Categories whose leader is still shown when showClassLeader is false.
        /// </summary>
        private List<string> myCategoriesToShowLeader = new List<string>();


        /// <summary>
        /// Reapplies the stored predicates and leader settings. The rank and in-car arguments are
        /// not stored, so they revert to the four-argument defaults: all ranks shown and
        /// ShowOnlyInCar set to true.
        /// </summary>
        public void RefreshDoubleFilter()
        {
            ApplyDoubleFilter(myCarFilterFunc, myCategoryFilterFunc, myShowClassLeader, myCategoriesToShowLeader);
        }

        /// <summary>
        /// Shows all driver ranks and passes true for ShowOnlyInCar, so items implementing
        /// IFilterableItemDriverCategorisation appear only when IsInCar is true.
        /// </summary>
        public void ApplyDoubleFilter(Func<T, bool> carFilterFunc, Func<T, bool> categoryFilterFunc, bool showClassLeader, List<string> categoriesToShowLeader)
        {
            ApplyDoubleFilter(carFilterFunc, categoryFilterFunc, showClassLeader, categoriesToShowLeader, true, true, true, true, true);
        }


        /// <summary>
        /// Rebuilds the visible list as the union of several sets drawn from OriginalList: items
        /// passing carFilterFunc, categorized items with SortCategory above zero, items passing
        /// categoryFilterFunc, and class leaders (all of them, or only those of
        /// categoriesToShowLeader). Each item is added once. Items implementing
        /// IFilterableItemDriverCategorisation must then also pass the rank and in-car tests. The
        /// settings are stored before the type check, so RefreshDoubleFilter uses them even if this
        /// call returns early.
        /// </summary>
        public void ApplyDoubleFilter(Func<T, bool> carFilterFunc, Func<T, bool> categoryFilterFunc, bool showClassLeader, List<string> categoriesToShowLeader, bool ShowPlatinum, bool ShowGold, bool ShowSilver, bool ShowBronze, bool ShowOnlyInCar)
        {
            myCarFilterFunc = carFilterFunc;
            myCategoryFilterFunc = categoryFilterFunc;
            myShowClassLeader = showClassLeader;
            myCategoriesToShowLeader = categoriesToShowLeader;

            // Item types that are not IFilterableItem are not filtered, and the visible list is
            // left as it is.
            if (!typeof(IFilterableItem).IsAssignableFrom(GetItemType()))
                return;

            if (typeof(IFilterableItem).IsAssignableFrom(GetItemType()))
            {
                // Events stay off during the rebuild, so the additions below are not copied into
                // OriginalList again.
                RaiseListChangedEvents = false;
                this.Clear();
                List<IFilterableItem> filteredReturn = new List<IFilterableItem>();

                if (typeof(ICategorizedSortItem).IsAssignableFrom(GetItemType()))
                {
                    // With manual override support, an item with SortCategory above zero is kept
                    // unless its override is Hidden; FilterAllSortCategoies is not consulted on
                    // this path.
                    if (typeof(IFilterManualOverride).IsAssignableFrom(GetItemType()))
                    {
                        foreach (T item in myOriginalList)
                        {
                            ICategorizedSortItem o = (ICategorizedSortItem)item;
                            if (o.SortCategory > 0)
                            {
                                if (((IFilterManualOverride)o).FilterManualOverride != eFilterManualOverride.Hidden)
                                    filteredReturn.Add((IFilterableItem)o);
                            }
                        }
                    }
                    else
                    {
                        foreach (T item in myOriginalList)
                        {
                            ICategorizedSortItem o = (ICategorizedSortItem)item;
                            // Without overrides, setting FilterAllSortCategoies to true keeps
                            // every item out of this set, so only the predicates and the leaders
                            // decide.
                            if ((!FilterAllSortCategoies) && (o.SortCategory > 0))
                                filteredReturn.Add((IFilterableItem)o);
                        }
                    }
                }


                var simpleFilterReturn =
                    ApplySingleFilter(myCarFilterFunc);

                List<IFilterableItem> filteredReturn2 =
                    ApplySingleFilter(myCategoryFilterFunc);

                List<IFilterableItem> classLeaderList =
                    GetClassLeaderList();

                // Merging into the car filter's result with Contains keeps each item once; the
                // final sort decides the order shown.
                if (typeof(ICategorizedSortItem).IsAssignableFrom(GetItemType()))
                {
                    foreach (IFilterableItem item in filteredReturn)
                    {
                        if (!(simpleFilterReturn.Contains(item)))
                        {
                            simpleFilterReturn.Add(item);
                        }
                    }

                }

                for (int i = filteredReturn2.Count - 1; i >= 0; i += -1)
                {
                    if (!(simpleFilterReturn.Contains(filteredReturn2[i])))
                    {
                        simpleFilterReturn.Add(filteredReturn2[i]);
                    }
                }

                // With leaders hidden, only the first leader of each listed category, matched on
                // CategoryID, is still added; a null list adds none.
                if (showClassLeader)
                {

                    for (int i = classLeaderList.Count - 1; i >= 0; i += -1)
                    {
                        if (!(simpleFilterReturn.Contains(classLeaderList[i])))
                        {
                            simpleFilterReturn.Add(classLeaderList[i]);
                        }
                    }
                } else
                {
                    if (categoriesToShowLeader != null)
                    {
                        foreach (string category in categoriesToShowLeader)
                        {
                            IFilterableItem classLeaderToShow = classLeaderList.FirstOrDefault(x => x.CategoryID == category);
                            if (classLeaderToShow != null) { 
                            if (!(simpleFilterReturn.Contains(classLeaderToShow)))
                            {
                                simpleFilterReturn.Add(classLeaderToShow);
                                }
                            }
                        }
                    }
                }

                // Rank test: an item passes if any rank it holds is enabled, or if it holds no
                // rank at all. A driver who is only gold, with ShowGold false, fails every branch
                // and is dropped, while a driver with no rank flags passes. ShowOnlyInCar then
                // also requires IsInCar. Items without this interface are always added.
                foreach (IFilterableItem item in simpleFilterReturn)
                {
                    T item2 = (T)item;
                    
                    if (item2 is IFilterableItemDriverCategorisation interfaceItem2)
                    {
                        bool driverCategoryFlag = false;

                        if ((interfaceItem2.IsPlatinumDriver) & ShowPlatinum)
                        {
                            driverCategoryFlag = true;
                        }
                        else if ((interfaceItem2.IsGoldDriver) & ShowGold)
                        {
                            driverCategoryFlag = true;
                        }
                        else if ((interfaceItem2.IsSilverDriver) & ShowSilver)
                        {
                            driverCategoryFlag = true;
                        }
                        else if ((interfaceItem2.IsBronzeDriver) & ShowBronze)
                        {
                            driverCategoryFlag = true;
                        }
                        else if ((!(interfaceItem2.IsPlatinumDriver)) && (!(interfaceItem2.IsGoldDriver)) && (!(interfaceItem2.IsSilverDriver)) && (!(interfaceItem2.IsBronzeDriver)))
                        {
                            driverCategoryFlag = true;
                        }

                        if ((driverCategoryFlag) && ( (interfaceItem2.IsInCar & ShowOnlyInCar) || !ShowOnlyInCar))
                        {
                            this.Add(item2);
                        }
                    } else
                    {
                        this.Add(item2);
                    }
                }

                // Re-sorts by the last sort property and raises a single Reset, as ApplyNoFilter
                // does.
                ApplySortCore(SortProp, SortDirection);
                RaiseListChangedEvents = true;
                OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
            }
        }


        /// <summary>
        /// Parsed form of one "property operator value" filter part, as produced by ParseFilter.
        /// </summary>
        public struct SingleFilterInfo {
            public string PropName;
            public PropertyDescriptor PropDesc;
            public object CompareValue;
            public char OperatorValue;
        }

        /// <summary>
        /// Adds to results each OriginalList item whose property value equals CompareValue under
        /// the '=' operator; '&lt;' and '&gt;' add nothing. Items with a manual override bypass the
        /// test: Visible always adds the item, Disabled applies the normal test, and any other
        /// value adds nothing. Null values are skipped, and non-null values must implement
        /// IComparable.
        /// </summary>
        private void ApplySingleFilterPart(SingleFilterInfo filterParts, List<IFilterableItem> results)
        {
            foreach(T item in OriginalList)
            {
               object value = filterParts.PropDesc.GetValue(item);
                if (value != null)
                {

                    if (typeof(IFilterManualOverride).IsAssignableFrom(item.GetType()))
                    {
                        eFilterManualOverride rc = ((IFilterManualOverride)item).FilterManualOverride;

                        if (rc == eFilterManualOverride.Disabled)
                        {
                            int a = ((IComparable)value).CompareTo(filterParts.CompareValue);
                            if ((filterParts.OperatorValue == FilterOperatorResolver(FilterOperator.EqualTo) & (a == 0)))
                                results.Add(((IFilterableItem)item));
                        } else
                            if (rc == eFilterManualOverride.Visible)
                            results.Add(((IFilterableItem)item));
                    } else
                    {
                        int a = ((IComparable)value).CompareTo(filterParts.CompareValue);
                        if ((filterParts.OperatorValue == FilterOperatorResolver(FilterOperator.EqualTo) & (a == 0)))
                            results.Add(((IFilterableItem)item));
                    }
                }
            }
        }

    
        /// <summary>
        /// Returns the OriginalList items the predicate accepts, in OriginalList order; each is
        /// cast to IFilterableItem, a type the caller has already checked.
        /// </summary>
        private List<IFilterableItem> ApplySingleFilter(Func<T, bool> filterMatcher)
        {
            List<IFilterableItem> filteredReturnList = new List<IFilterableItem>();

            foreach (T item in OriginalList)
            {
                IFilterableItem item2 = (IFilterableItem)item;
                if (filterMatcher((T)item2))
                    filteredReturnList.Add(item2);
            }
            return filteredReturnList;
        }

        /// <summary>
        /// Get a list of all the class leaders in the list  
        /// </summary>
        private List<IFilterableItem> GetClassLeaderList()
        {
            // Keeps OriginalList order, so when several leaders share a CategoryID, the
            // FirstOrDefault call in ApplyDoubleFilter picks the earliest.
            List<IFilterableItem> tempListReturn = new List<IFilterableItem>();
            foreach (T item in OriginalList)
            {
                IFilterableItem item2 = (IFilterableItem)item;
                if (item2.IsClassLeader)
                    tempListReturn.Add(item2);
            }
            return tempListReturn;

        }

        /// <summary>
        /// Text last applied by the Filter setter; empty when no text filter is active.
        /// </summary>
        private string filterValue = "";

        /// <summary>
        /// property[<>=]'filterstring' - several filters may be joined with " OR ".
        /// </summary>
        public string Filter
        {
            get { return filterValue; }
            set
            {
                // A BindingSource hands null for "no filter" (Mono does so on binding): read as "".
                value ??= "";
                // Setting the same text again does nothing, so it cannot be used to reapply a
                // filter; for that reason OnListChanged first clears it to "".
                if ((filterValue == value))
                {
                }
                else
                {
                    // The pattern is not anchored, so the value only has to contain a matching
                    // part somewhere, such as "Position=3".
                    if ((!string.IsNullOrEmpty(value) & !(Regex.IsMatch(value, BuildRegExForFilterFormat(), RegexOptions.Singleline))))
                    {
                        throw new ArgumentException("Filter is not in the format: propName[<>=]'value'.");
                    }

                    // Events are off, so Clear and the additions in ApplyFilter are not reported
                    // to bound controls one by one and do not add the items to OriginalList again.
                    RaiseListChangedEvents = false;
                    this.Clear();
                    // Each " OR " part (exact case and spacing) adds the OriginalList items it
                    // matches. An empty value gives no parts and leaves the visible list empty;
                    // ApplyNoFilter is what brings every item back.
                    foreach (string singleFilterText in value.Split(new string[] { " OR " }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        SingleFilterInfo filterParts = ParseFilter(singleFilterText);
                        ApplyFilter(filterParts);
                    }
                    // Stored only after every part has been applied, so a failing part leaves
                    // filterValue at its previous text.
                    filterValue = value;
                    ApplySortCore(SortProp, SortDirection);
                    RaiseListChangedEvents = true;
                    this.OnListChanged(new System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1));
                }
            }
        }


        public void RemoveFilter()
        {

        }

        public bool SupportsFiltering
        {
            get { return true; }
        }


        /// <summary>
        /// Character class matching exactly one of '&gt;', '&lt;' or '='.
        /// </summary>
        private const string filterOperatorTemplate = "[><=]";
        /// <summary>
        /// Optional space, optional quote, at least one character, optional quote.
        /// </summary>
        private const string filterValueTemplate = @"\s?'?.+'?";

        //Sample filter:  "[EmployeeName Check ] = 'smith'"
        //Property epression allows spaces inside [...], optionally can contain trailing space
        //                                               after closing ]
        //Followed by one of: <, >, = characters
        //Followed by optional ' and any character and optional ' in the string.


        public string BuildRegExForFilterFormat()
        {
            // Builds a pattern of an optional '[', one or more word or space characters, an
            // optional ']', an optional space, the operator and the value part. For example,
            // "[Position] = '3'" matches, with "Position" as the name.
            StringBuilder regExFilterBuilder = new StringBuilder();
            regExFilterBuilder.Append(@"\[?[\w\s]+\]?\s?");
            regExFilterBuilder.Append(filterOperatorTemplate);
            regExFilterBuilder.Append(filterValueTemplate);
            return regExFilterBuilder.ToString();
        }


        /// <summary>
        /// Adds every OriginalList item whose property value compares equal to CompareValue; only
        /// the '=' operator produces matches, so '&lt;' and '&gt;' parts add nothing. Null values
        /// are skipped, and values must implement IComparable. Items are added in OriginalList
        /// order, after any added by earlier parts.
        /// </summary>
        private void ApplyFilter(SingleFilterInfo filterParts)
        {
            List<T> newList = new List<T>();

            foreach (T item in OriginalList)
            {
                if (filterParts.PropDesc.GetValue(item) != null)
                {
                    int a = ((IComparable)filterParts.PropDesc.GetValue(item)).CompareTo(filterParts.CompareValue);

                    if ((filterParts.OperatorValue == FilterOperatorResolver(FilterOperator.EqualTo) & (a) == 0))
                        newList.Add(item);
                }

            }
            foreach (T item in newList)
                Add(item);
        }



        #region Other methods
        /// <summary>
        /// Splits one part into property, operator and typed value. For "[Position] = '3'", the
        /// operator is '=', the pieces are "[Position] " and " '3'", the name is "Position" and the
        /// value text is "3". The property type's TypeConverter then turns "3" into the int 3 for
        /// an int property. The property is looked up on the IFilterableItem interface, not on T,
        /// so only that interface's properties can be filtered on.
        /// </summary>
        private SingleFilterInfo ParseFilter(string filterPart)
        {
            SingleFilterInfo filterParts = new SingleFilterInfo();
            filterParts.OperatorValue = Convert.ToChar(Convert.ToString(DetermineFilterOperator(filterPart)));
            //Now that we know the operator, we can split the string up:
            string[] splitFilter = filterPart.Split(Convert.ToChar(filterParts.OperatorValue));
            // Brackets and any " AND " are removed from the name before the lookup.
            filterParts.PropName = splitFilter[0].Replace("[", "").Replace("]", "").Replace(" AND ", "").Trim();
            PropertyDescriptor property = TypeDescriptor.GetProperties(typeof(IFilterableItem))[filterParts.PropName];
            filterParts.PropDesc = property;
            string sFIlterValue = StripOffQuotes(splitFilter[1]);

            //Convert the filter value to the specific type we need to filter by:
            try
            {
                // Only a NotSupportedException from the conversion is rewrapped below; other
                // conversion failures propagate as the converter throws them.
                var converter = TypeDescriptor.GetConverter(property.PropertyType);
                filterParts.CompareValue = converter.ConvertFromString(sFIlterValue);
            }
            catch (NotSupportedException)
            {
                throw new InvalidOperationException("Specified filter value " + sFIlterValue + " can not be converted from string. Implement a type converter for " + property.PropertyType.ToString());
            }

            return filterParts;

        }



        /// <summary>
        /// Chooses the operator by pattern, trying '=' first: an '=' not preceded by '&lt;', '&gt;'
        /// or '^'; then a '&lt;' followed by a character other than '&gt;', '^' or '='; then a
        /// '&gt;' between characters other than '&lt;' and '='. Composite operators match nothing,
        /// so "Pos&lt;=3" gives None (a space). The same happens for an '=' as the first character,
        /// a '&lt;' as the last character, or a '&gt;' at either end.
        /// </summary>
        private char DetermineFilterOperator(string filterPart)
        {
            if (Regex.IsMatch(filterPart, @"[^>^<]="))
            {
                return FilterOperatorResolver(FilterOperator.EqualTo);
            }
            else if (Regex.IsMatch(filterPart, @"<[^>^=]"))
            {

                return FilterOperatorResolver(FilterOperator.LessThan);
            }
            else if (Regex.IsMatch(filterPart, @"[^<]>[^=]"))
            {
                return FilterOperatorResolver(FilterOperator.GreaterThan);
            }
            return FilterOperatorResolver(FilterOperator.None);
        }



        /// <summary>
        /// When a quote follows at least one character, removes the first and the last single quote
        /// and trims, so " 'smith'" becomes "smith". Without such a quote the text is returned
        /// unchanged, including any leading space.
        /// </summary>
        private string StripOffQuotes(string filterPart)
        {

            if (Regex.IsMatch(filterPart, ".+'"))
            {
                //Single quotes were specified around the filter value.
                //Just remove the quotes, and club everything in between
                //together:
                int iQuotePos = filterPart.IndexOf("'");
                filterPart = filterPart.Remove(iQuotePos, 1);
                iQuotePos = filterPart.LastIndexOf("'");
                filterPart = filterPart.Remove(iQuotePos, 1);
                filterPart = filterPart.Trim();
            }
            return filterPart;
        }

        public enum FilterOperator
        {
            EqualTo = 0,
            LessThan = 1,
            GreaterThan = 2,
            None = 3
        }

        /// <summary>
        /// Maps each operator to the character that ParseFilter splits on and ApplyFilter compares
        /// with; None maps to a space.
        /// </summary>
        private char FilterOperatorResolver(FilterOperator value)
        {
            switch (value)
            {
                case FilterOperator.EqualTo:
                    return '=';
                case FilterOperator.LessThan:
                    return '<';
                case FilterOperator.GreaterThan:
                    return '>';
                case FilterOperator.None:
                    return ' ';
                default:
                    throw new InvalidOperationException("Invalid filter operator");
            }
        }

        #endregion

        #endregion


        #region  IBindingList Methods
        /// <summary>
        /// Returns the backing list itself, so changes made through it bypass the visible list and
        /// raise no events.
        /// </summary>
        public List<T> OriginalList
        {
            get { return myOriginalList; }
        }


        /// <summary>
        /// Matches by reference in the visible list only, so an equal but distinct instance, or an
        /// item hidden by a filter, gives -1.
        /// </summary>
        public int GetIndexOfItem(T anItem)
        {
            for (int i = 0; (i < this.Count()); i++)
            {
                if ((object)this[i] == (object)anItem)
                {
                    return i;
                }
            }
            return -1;
        }


        /// <summary>
        /// Removes the item from both lists. The flag makes OnListChanged skip its index-based
        /// removal, because a visible index need not match the item's position in OriginalList. The
        /// item is then removed from OriginalList by reference, but only after the base removal has
        /// succeeded.
        /// </summary>
        protected override void RemoveItem(int index)
        {
            if ((index >= 0 & index < this.Count))
            {
                T item = this[index];
                myIsRemovingSingleItem = true;
                try
                {
                    base.RemoveItem(index);
                }
                finally
                {
                    myIsRemovingSingleItem = false;
                }
                OriginalList.Remove(item);
            }
            else
            {
                base.RemoveItem(index);
            }
        }

        /// <summary>
        /// True only while RemoveItem is inside base.RemoveItem.
        /// </summary>
        private bool myIsRemovingSingleItem = false;
        /// <summary>
        /// Keeps OriginalList in step with additions and deletions reported by BindingList. It only
        /// runs for changes raised while RaiseListChangedEvents is true, which is why the filter
        /// rebuilds turn events off first.
        /// </summary>
        protected override void OnListChanged(System.ComponentModel.ListChangedEventArgs e)
        {
                if (e.ListChangedType == System.ComponentModel.ListChangedType.ItemAdded)
                {
                    // Reads the newly inserted item at NewIndex and appends it to the master list.
                    OriginalList.Add(this[e.NewIndex]);

                    // An active text filter is reapplied by clearing it and setting it again,
                    // because the setter ignores an unchanged value; the new item then stays
                    // visible only if it matches.
                    if (!string.IsNullOrEmpty(Filter))
                    {
                        string x = Filter;
                        Filter = "";
                        Filter = x;
                    }
                    base.OnListChanged(e);
                }
                else if (e.ListChangedType == System.ComponentModel.ListChangedType.ItemDeleted)
                {
                    // A deletion not made through RemoveItem removes the entry at the same index
                    // from OriginalList.
                    if (!myIsRemovingSingleItem)
                        OriginalList.RemoveAt(e.NewIndex);
                    base.OnListChanged(e);
                }
                else
                {
                    base.OnListChanged(e);
                }
            
        }

        /// <summary>
        /// Detaches handlers and disposes per-item resources for every item in OriginalList, then
        /// empties both lists. Disposal must run before the Clear calls because it reads the items
        /// from myOriginalList. Clearing the visible list raises Reset, not ItemDeleted, so
        /// OnListChanged does not touch OriginalList here.
        /// </summary>
        public void ResetList()
        {
            foreach (T item in myOriginalList)
            {
                BeldeVel.Core.NETStandard.Helpers.EventHelpers.RemoveAllEventHandlers(item);
            }

            //remove serial events from linked lists 
            foreach (PropertyDescriptor o in GetItemProperties(null))
            {
                // Only the descriptors returned by GetItemProperties are inspected: values typed
                // IDisposable are disposed, and the elements of two known list types are disposed
                // one at a time.
                if (typeof(IDisposable).IsAssignableFrom(o.PropertyType))
                {
                    foreach (T item in myOriginalList)
                    {
                        IDisposable key = (IDisposable)o.GetValue(item);
                        if (key != null)
                            key.Dispose();
                    }
                } else
                    if (typeof(List<TimeDataType>).IsAssignableFrom(o.PropertyType))
                {
                    foreach (T item in myOriginalList)
                    {
                        List<TimeDataType> key = (List<TimeDataType>)o.GetValue(item);
                        if (key != null)
                        {
                            foreach (TimeDataType item2 in key)
                            {
                                item2.Dispose();
                            }
                        }
                    }
                } else
                if (o.PropertyType == typeof(SectorList2))
                    {
                    foreach (T item in myOriginalList)
                    {
                        SectorList2 key = (SectorList2)o.GetValue(item);
                        if (key != null)
                        {
                            foreach (SectorCorrelationItem item2 in key)
                            {
                                item2.Dispose();
                            }
                        }
                    }
                }
            }
            myOriginalList.Clear();
            this.Clear();
        }


        /// <summary>
        /// Writes an "AdvBindingList" element holding the sort direction as an integer (Ascending
        /// 0, Descending 1) and the current sort string; filters are not saved.
        /// </summary>
        public void SaveToXML(System.Xml.XmlElement parentXMLElement)
        {
            System.Xml.XmlDocument xmlDoc = parentXMLElement.OwnerDocument;
            System.Xml.XmlElement xmlElement = null;
            xmlElement = xmlDoc.CreateElement("AdvBindingList");

            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, "SortOrder", ((int)mySortDirection).ToString(), xmlElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML(xmlDoc, "SortString", myCurrentSortString, xmlElement);
            parentXMLElement.AppendChild(xmlElement);
        }

        /// <summary>
        /// Reads SortOrder and SortString from every "AdvBindingList" child, so a later element
        /// overwrites an earlier one, and then re-sorts. The direction is written to the field, so
        /// myComparer keeps its previous Direction; a non-numeric SortOrder makes int.Parse throw.
        /// </summary>
        public void LoadFromXML(System.Xml.XmlElement parentXMLElement)
        {

            for (int i = 0; (i <= parentXMLElement.ChildNodes.Count - 1); i++)
            {
                

                if (parentXMLElement.ChildNodes[i].Name == "AdvBindingList")
                {
                    System.Xml.XmlNode advBindingListNode = parentXMLElement.ChildNodes[i];

                    for (int j = 0; (j <= advBindingListNode.ChildNodes.Count - 1); j++)
                    {
                        switch (advBindingListNode.ChildNodes[j].Name)
                        {
                            case "SortOrder":
                                mySortDirection = (ListSortDirection)(int.Parse(advBindingListNode.ChildNodes[j].InnerText));
                                break;
                            case "SortString":
                                myCurrentSortString = advBindingListNode.ChildNodes[j].InnerText;
                                break;

                        }
                    }
                }
            }

            // Runs even when no element was found, reapplying the current sort.
            RefreshSort();

        }

        #endregion


        /// <summary>
        /// Pairs an item with its key value for the placement pass in ApplySortCore, which swaps
        /// these entries together with the items.
        /// </summary>
        private class FindContainer
        {
            public T Item { get; set; }
            public object KeyValue { get; set; }
            public FindContainer(T item, object keyValue)
            {
                Item = item;
                KeyValue = keyValue;
            }
        }

    }
}
