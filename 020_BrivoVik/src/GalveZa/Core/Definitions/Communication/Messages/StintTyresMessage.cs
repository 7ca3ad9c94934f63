/*
 * Timing message tagged "STM" that pairs a car ID with a StintTyreSet. Both are kept in protected
 * fields and read and written through properties.
 */
using System;
using BrivoVik.Core.Definitions.DataContainers;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
	[TimingMessage("STM")]
	public class StintTyresMessage : BaseTimingMessage
	{
	    public override string SerializeMessage()
	    {
	        throw new NotImplementedException();
	    }

	    public override bool DeserializeMessage(string[] messageParams)
	    {
	        throw new NotImplementedException();
	    }

		#region MEMBERS

		protected string myCarID;

        /// <summary>
        /// Holds the object passed in by reference; the constructor and setter store it without
        /// copying.
        /// </summary>
        protected StintTyreSet myStintTyreSet;

		#endregion 

		#region PROPERTIES

		[System.Text.Json.Serialization.JsonPropertyName("cid")]
		public string CarID
		{
			get { return myCarID; }
			set { myCarID = value; }
		}

		[System.Text.Json.Serialization.JsonPropertyName("sts")]
        public StintTyreSet StintTyreSet
		{
			get { return myStintTyreSet; }
			set { myStintTyreSet = value; }
		}

		#endregion

		#region CONSTRUCTOR

		/// <summary>
		/// Leaves both CarID and StintTyreSet null.
		/// </summary>
		public StintTyresMessage()
			: base()
		{
		}

		public StintTyresMessage(string aCarID, StintTyreSet aStintTyreSet)
			: base()
		{
			myCarID = aCarID;
			myStintTyreSet = aStintTyreSet;
		}

		#endregion
    }
}
