/*
 * Names a competitor class under code "CL" by ID and description, and supplies a comparer that
 * treats two messages as equal when their ClassIDs match.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("CL")]
	public class ClassInformationMessage : BaseTimingMessage
	{
		#region Variables
		protected string myClassID;
		protected string myClassDescription;
		#endregion

		#region Properties
		[JsonPropertyName("cid")]
		public string ClassID
		{
			get { return myClassID; }
			set { myClassID = value; }
		}

		[JsonPropertyName("cd")]
		public string ClassDescription
		{
			get { return myClassDescription; }
			set { myClassDescription = value; }
		}
		#endregion

		#region Constructors
		public ClassInformationMessage()
		{
		}

		public ClassInformationMessage(string aClassID, string aClassDescription)
		{
			myClassID = aClassID;
			myClassDescription = aClassDescription;
		}
		#endregion

		#region BaseItemImplementation
		public override string SerializeMessage()
		{
			throw new NotImplementedException();
		}

		public override bool DeserializeMessage(string[] messageParams)
		{
			throw new NotImplementedException();
		}
		#endregion
	}

    public class ClassInformationMessageComparer : IEqualityComparer<ClassInformationMessage>
    {
        public bool Equals(ClassInformationMessage x, ClassInformationMessage y)
        {
            // Returns false when either side is null, so even two null references count as
            // unequal.
            if (x == null || y == null)
            {
                return false;
            }

            return x.ClassID == y.ClassID;
        }

        public int GetHashCode(ClassInformationMessage obj)
        {
            // Equal IDs have equal lengths, so this agrees with Equals. A null ClassID throws
            // here, and IDs of the same length, such as "A1" and "B2", share a hash code.
            return (obj.ClassID.Length);
        }
    }
}
