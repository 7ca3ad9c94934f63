/*
 * A tree node that holds an alias name, a value array and a level, all fixed at construction,
 * along with a parent link and a list of children. ReportUIInterface builds trees of these nodes
 * and searches them.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BeldeVel.ReportGeneration.MathChannels
{
	internal class AliasIdNode
	{
		#region properties
		public AliasIdNode Parent { get; set; }
		public string AliasID { get { return myAliasID; } }
		public string[] Values { get { return myValues; } }
		public int Level { get { return myLevel; } }
		public List<AliasIdNode> Children { get; set; } = new List<AliasIdNode>();

        private string myAliasID;
        private string[] myValues;
        private int myLevel;

        #endregion

        internal AliasIdNode(string anAliasID, string[] aValues, int aLevel)
		{
			myAliasID = anAliasID;
			myValues = aValues;
			myLevel = aLevel;
		}

		/// <summary>
		/// Sets Parent before appending the node; it does not check for duplicates.
		/// </summary>
		public void AddChild(AliasIdNode aNode)
		{
			aNode.Parent = this;
			Children.Add(aNode);
		}

		/// <summary>
		/// Checks only the direct children, comparing the values element by element and in order.
		/// </summary>
		public bool ChildrenContainsByID(string anAliasID, string[] anId)
		{
			foreach (AliasIdNode vChild in Children)
			{
				if ((vChild.AliasID == anAliasID)  &&
					(Enumerable.SequenceEqual<string>(vChild.Values, anId)))
				{
					return true;
				}
			}
			return false;
		}

	}
}
