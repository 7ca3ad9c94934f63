/*
 * Records alias values in two private structures that AddAtLevel fills together. _idDictionary
 * maps each alias name to a level and to the distinct value arrays seen for it. _topNodes is a
 * forest of AliasIdNode trees whose roots are level-0 entries; deeper entries hang under a chain
 * of parent alias/value pairs. IsChildOfValue searches the trees for a child alias/value below a
 * parent alias/value at the given levels, while GetAllAliasesOfGivenLevelFromList and
 * GetAllValuesForAGivenAlias read only the dictionary. Value arrays are compared element by
 * element, in order, with SequenceEqual.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BeldeVel.ReportGeneration.MathChannels
{
    public class BaseReportElement
    {

    }

    public class ReportUIInterface
    {
		/// <summary>
		/// Tries each root in turn and returns true at the first tree where a node matching the
		/// parent's level, alias and values has, somewhere below it at aChildLevel, a node matching
		/// the child alias and values. With no roots it returns false.
		/// </summary>
		public bool IsChildOfValue(string aParentAlias, string aChildAlias, string[] aParentValue, string[] aChildValue, int aParentLevel, int aChildLevel)
        {
			foreach (AliasIdNode vNode in _topNodes)
			{
				if (IsChildOfValue_Recurse(aParentAlias, aChildAlias, aParentValue, aChildValue, aParentLevel, aChildLevel, vNode))
				{
					return true;
				}
			}

			return false;
		}

		private bool IsChildOfValue_Recurse(string aParentAlias, string aChildAlias, string[] aParentValue, string[] aChildValue, int aParentLevel, int aChildLevel, AliasIdNode aNode)
		{
			// A node counts as the parent only when its level, alias and values all match.
			// Otherwise the walk goes deeper only while the node's level is below aParentLevel, so
			// a subtree already at or past that level is skipped.
			if ((aNode.Level == aParentLevel) &&
			    (aParentAlias == aNode.AliasID) &&
			    (Enumerable.SequenceEqual<string>(aNode.Values, aParentValue)))
			{
				foreach (AliasIdNode vChild in aNode.Children)
				{
					// A child above the target level is searched from its own children downward; a
					// child exactly at aChildLevel must match directly; a child deeper than
					// aChildLevel is ignored. For example, with parent level 1 and child level 3,
					// a level-2 child leads into its level-3 children.
					if (vChild.Level < aChildLevel)
					{
						foreach (AliasIdNode vChildren in vChild.Children)
						{
							if (IsChildOfValue_Recurse_ValidParentsFound(aChildAlias, aChildValue, aChildLevel, vChildren))
							{
								return true;
							}
						}
					}
					else if ((vChild.Level == aChildLevel) &&
							 (aChildAlias == vChild.AliasID) &&
							 (Enumerable.SequenceEqual<string>(vChild.Values, aChildValue)))
					{
						return true;
					}
				}
			}
			else if (aNode.Level < aParentLevel)
			{
				foreach (AliasIdNode vChild in aNode.Children)
				{
					if (IsChildOfValue_Recurse(aParentAlias, aChildAlias, aParentValue, aChildValue, aParentLevel, aChildLevel, vChild))
					{
						return true;
					}
				}
			}

			// A matched parent with no matching descendant also ends here, and the caller then
			// moves on to the remaining siblings or roots.
			return false;
		}

		/// <summary>
		/// Descends while the levels stay below aChildLevel. At or past that level, a node counts
		/// only if its level equals aChildLevel and its alias and values match, so a node deeper
		/// than the target ends its branch with false.
		/// </summary>
		private bool IsChildOfValue_Recurse_ValidParentsFound(string aChildAlias, string[] aChildValue, int aChildLevel, AliasIdNode aNode)
		{
			if (aNode.Level < aChildLevel)
			{
				foreach (AliasIdNode vChildren in aNode.Children)
				{
					if (IsChildOfValue_Recurse_ValidParentsFound(aChildAlias, aChildValue, aChildLevel, vChildren))
					{
						return true;
					}
				}
				return false;
			}

			return (aNode.Level == aChildLevel) &&
			       (aChildAlias == aNode.AliasID) &&
			       Enumerable.SequenceEqual<string>(aNode.Values, aChildValue);
		}

		/// <summary>
		/// Walks the tree the same way as the overload above, but a node at aChildLevel matches on
		/// its values alone, whatever its alias.
		/// </summary>
		private bool IsChildOfValue_Recurse_ValidParentsFound(string[] aChildValue, int aChildLevel, AliasIdNode aNode)
        {
			if (aNode.Level < aChildLevel)
			{
				foreach (AliasIdNode vChildren in aNode.Children)
				{
					if (IsChildOfValue_Recurse_ValidParentsFound(aChildValue, aChildLevel, vChildren))
					{
						return true;
					}
				}
			}
			else if (aNode.Level == aChildLevel)
			{
				return Enumerable.SequenceEqual<string>(aNode.Values, aChildValue);
			}

			return false;
        }

		/// <summary>
		/// Records aValueToAdd under anAliasToAdd in the dictionary first, then places it in the
		/// trees by level. Level 0 makes a root, level -1 stops at the dictionary, and any other
		/// level hangs the value under the node reached by walking the parent alias/value chain
		/// down from a root.
		/// </summary>
		public bool AddAtLevel(string anAliasToAdd, string[] aValueToAdd, string[] aParentAliases, List<string[]> aListOfParentValues, int aLevel)
		{
			bool vReturn = true;
			// The dictionary result decides the return value only for level -1; every other level
			// ignores it.
			if (!AddNewVariableMapping(anAliasToAdd, new List<string[]>() { aValueToAdd }, aLevel))
			{
				vReturn = false;
			}

			if (aLevel == 0)
			{

				bool vCanAddAsTop = true;
				// Roots are deduplicated by their values alone, so a second alias with the same
				// values at level 0 adds no root, and the method then returns false.
				foreach (AliasIdNode vTopNode in _topNodes)
				{
					if (Enumerable.SequenceEqual<string>(vTopNode.Values, aValueToAdd))
					{
						vCanAddAsTop = false;
						break;
					}
				}

				if (vCanAddAsTop)
				{
					_topNodes.Add(new AliasIdNode(anAliasToAdd, aValueToAdd, 0));
					return true;
				}
			}
			else if (aLevel == -1)
			{
				return vReturn;
			}
			else
			{
				//Verify that the two collection have the same length
				if (Enumerable.Count(aParentAliases) != Enumerable.Count(aListOfParentValues))
				{
					// The dictionary was already updated above, so this exception leaves that new
					// mapping in place.
					throw new InvalidOperationException("The parent alias and value collection must have the same length");
				}

				bool vResult = false;

				// Roots differ in their values, and siblings differ in alias or values, so at most
				// one path can match the chain and at most one node is added.
				foreach (AliasIdNode vNode in _topNodes)
				{
					// The aliases are copied per root. aListOfParentValues is passed as is, and
					// the recursion works on trimmed copies of it.
					if (AddAtLevel_Recurse(anAliasToAdd, aValueToAdd, Enumerable.ToList<string>(aParentAliases), aListOfParentValues, vNode, aLevel))
					{
						vResult = true;
					}
				}

				return vResult;

			}

			return false;
		}

		/// <summary>
		/// Each chain entry must match the current node by alias and values. Example: parents [A,
		/// B] with values [[1], [2]] first match root A/[1], then its child B/[2], and the new node
		/// becomes a child of B/[2] with aLevel stored as given.
		/// </summary>
		private bool AddAtLevel_Recurse(string anAliasToAdd, string[] aValueToAdd, List<string> aParentAliases, List<string[]> aListOfParentValues, AliasIdNode aNode, int aLevel)
		{
			// This is the last chain entry, so this node is the parent. If a child with the same
			// alias and values already exists, nothing is added and false is returned.
			if (aListOfParentValues.Count == 1)
			{
				if (aParentAliases[0] == aNode.AliasID)
				{
					if (Enumerable.SequenceEqual<string>(aNode.Values, aListOfParentValues[0]))
					{
						if (!aNode.ChildrenContainsByID(anAliasToAdd, aValueToAdd))
						{
							aNode.AddChild(new AliasIdNode(anAliasToAdd, aValueToAdd, aLevel));
							return true;
						}
					}
				}
			}
			else if (aListOfParentValues.Count>1)
			{
				if (aParentAliases[0] == aNode.AliasID)
				{
					if (Enumerable.SequenceEqual<string>(aNode.Values, aListOfParentValues[0]))
					{
						// New trimmed lists are assigned here, so the caller's lists stay as they
						// were.
						aListOfParentValues = Enumerable.ToList<string[]>(Enumerable.Skip<string[]>(aListOfParentValues, 1));
						aParentAliases = Enumerable.ToList<string>(Enumerable.Skip<string>(aParentAliases, 1));

						bool vResult = false;

						foreach (AliasIdNode vChildNode in aNode.Children)
						{
							if (AddAtLevel_Recurse(anAliasToAdd, aValueToAdd, aParentAliases, aListOfParentValues, vChildNode, aLevel))
							{
								vResult = true;
							}
						}

						return vResult;
					}
				}
			}
			// An empty chain or any mismatch ends here with false.
			return false;
		}

		/// <summary>
		/// For a new alias, it stores a copy of the list together with aLevel and returns true; the
		/// arrays inside are shared, not copied. For a known alias, it appends each array not
		/// already present element by element, keeps the level recorded first, and returns whether
		/// anything was appended.
		/// </summary>
		private bool AddNewVariableMapping(string aVariableName, List<string[]> aVariableValues, int aLevel)
		{
            if (!_idDictionary.ContainsKey(aVariableName))
            {
				var vNewValues = new List<string[]>();
				vNewValues.AddRange(aVariableValues);
				_idDictionary.Add(aVariableName, new AliasDictionaryItem(aLevel, vNewValues));
				return true;
            }
            else
            {
                AliasDictionaryItem aListToReturn = null;
				var vAnythingAdded = false;
				// The key was checked just above, so this lookup always succeeds.
				if (_idDictionary.TryGetValue(aVariableName, out aListToReturn))
				{
					foreach (string[] var in aVariableValues)
					{
						if (!(aListToReturn.Values.Any(x => Enumerable.SequenceEqual<string>(x, var))))
						{
							aListToReturn.Values.Add(var);
							vAnythingAdded = true;
						}
					}
				}

                return vAnythingAdded;
            }
		}

		/// <summary>
		/// returns all aliases (variable names) of the given Alias Value IDs of the mentioned level
		/// </summary>
		/// <param name="aListToTest"></param>
		/// <param name="aLevel"></param>
		/// <returns></returns>
		public List<string> GetAllAliasesOfGivenLevelFromList(List<string> aListToTest, int aLevel)
		{
			// Unknown names are skipped, while the order and any repeats in aListToTest are kept.
			// The level compared is the one recorded when the alias was first added.
			List<string> aListToReturn = new List<string>();
			foreach (string var in aListToTest)
			{
				AliasDictionaryItem aValue = null;
				if (_idDictionary.TryGetValue(var, out aValue))
				{
					if (aValue.Level == aLevel)
						aListToReturn.Add(var);
				}
			}
			return aListToReturn;
		}

		/// <summary>
		/// get all the alias values(as list of strings) for a given variable name ot alIS
		/// </summary>
		/// <param name="anAliasValue"></param>
		/// <returns></returns>
		public List<string[]> GetAllValuesForAGivenAlias(string anAliasValue)
		{
			AliasDictionaryItem aListToReturn = null;
			if (_idDictionary.TryGetValue(anAliasValue, out aListToReturn))
			{
				// Returns the stored list itself, so changes made by the caller alter the recorded
				// values.
				return aListToReturn.Values;
			}
			// An unknown alias gives null, not an empty list.
			return null;
		}

		#region internal fields

		/// <summary>
		/// Dictionnary qui lie les alias et les valeurs des élément vus dans les maps
		///		A: Alias
		///		L: LeVel
		///		V: Valeurs correspondantes
		/// </summary>
		Dictionary<string, AliasDictionaryItem> _idDictionary = new Dictionary<string, AliasDictionaryItem>();

		/// <summary>
		/// Roots of the alias trees, at most one for each distinct level-0 value array.
		/// </summary>
		List<AliasIdNode> _topNodes = new List<AliasIdNode>();
		#endregion

		/// <summary>
		/// Level is set once, when an alias is first recorded; Values then collects that alias's
		/// distinct value arrays.
		/// </summary>
		private class AliasDictionaryItem
		{
            public int Level { get; set; }
            public List<string[]> Values { get; set; }

			public AliasDictionaryItem(int aLevel, List<string[]> aValues)
			{
                Level = aLevel;
                Values = aValues;
			}
        }
	}
}
