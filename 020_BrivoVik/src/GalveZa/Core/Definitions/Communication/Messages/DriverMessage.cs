/*
 * Describes one driver under code "DR": the driver's names, the car they belong to, a
 * categorisation, whether they are in the car or a co-driver, and a report name. Each constructor
 * that receives no categorisation or report name fills it with the same fixed literal instead of
 * leaving it null. DriverMessageComparer treats two messages as the same driver when car ID, first
 * name and last name all match.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("DR")]
	public class DriverMessage : BaseTimingMessage
	{
		#region Variables
		protected string myFirstName;
		protected string myLastName;
		protected string myCarID;
		protected string myDriverCategorisation;
		protected bool myIsInCar;
		protected bool myIsCoDriver;
		#endregion

		#region Properties
		[JsonPropertyName("fn")]
		public string FirstName
		{
			get { return myFirstName; }
			set { myFirstName = value; }
		}

		[JsonPropertyName("ln")]
		public string LastName
		{
			get { return myLastName; }
			set { myLastName = value; }
		}

		[JsonPropertyName("cid")]
		public string CarID
		{
			get { return myCarID; }
			set { myCarID = value; }
		}

		[JsonPropertyName("dc")]
		public string DriverCategorisation
		{
			get { return myDriverCategorisation; }
			set { myDriverCategorisation = value; }
		}
			
		[JsonPropertyName("iic")]
		public bool IsInCar
		{
			get { return myIsInCar; }
			set { myIsInCar = value; }
		}

		[JsonPropertyName("icd")]
		public bool IsCoDriver
		{
			get { return myIsCoDriver; }
			set { myIsCoDriver = value; }
		}

		[JsonPropertyName("rn")]
		public string ReportName { get; set; }
		#endregion

		#region Constructors
		public DriverMessage()
		{
		}

		/// <summary>
		/// The only constructor that sets IsCoDriver; the others leave it false.
		/// </summary>
		public DriverMessage(string aFirstName, string aLastName, string aCarID, bool aIsInCar, bool isCoDriver)
		{
			myFirstName = aFirstName;
			myLastName = aLastName;
			myCarID = aCarID;
			myIsInCar = aIsInCar;
			myIsCoDriver = isCoDriver;
			DriverCategorisation = "%^&*&^%";
			ReportName = "%^&*&^%";
		}

		public DriverMessage(string aFirstName, string aLastName, string aCarID, bool aIsInCar)
		{
			myFirstName = aFirstName;
			myLastName = aLastName;
			myCarID = aCarID;
			myIsInCar = aIsInCar;
			DriverCategorisation = "%^&*&^%";
			ReportName = "%^&*&^%";
		}

		public DriverMessage(string aFirstName, string aLastName, string aCarID, string aDriverCategorisation, bool aIsInCar)
		{
			myFirstName = aFirstName;
			myLastName = aLastName;
			myCarID = aCarID;
			DriverCategorisation = aDriverCategorisation;
			myIsInCar = aIsInCar;
            ReportName = "%^&*&^%";
        }

		public DriverMessage(string aFirstName, string aLastName, string aCarID, bool aIsInCar, string aReportName)
		{
			myFirstName = aFirstName;
			myLastName = aLastName;
			myCarID = aCarID;
			myIsInCar = aIsInCar;
			// Writes the field directly, while the other constructors go through the
			// DriverCategorisation setter; both paths end in the same field.
			myDriverCategorisation = "%^&*&^%";
			ReportName = aReportName;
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

		/// <summary>
		/// For car "7", last name "N" and a driver in the car, this returns "DriverMessage: 7 N
		/// True"; the first name and the other fields are left out.
		/// </summary>
		public override string ToString()
		{
			return ("DriverMessage: " + myCarID + " " + myLastName + " " + myIsInCar.ToString());
		}
		#endregion
    }

    public class DriverMessageComparer : IEqualityComparer<DriverMessage>
    {
        public bool Equals(DriverMessage x, DriverMessage y)
        {
            if (x == null || y == null)
            {
                return false;
            }

            // Uses ordinal ==, so names differing only in case count as different drivers.
            return ((x.CarID == y.CarID) && (x.FirstName == y.FirstName) && (x.LastName == y.LastName));
        }

        public int GetHashCode(DriverMessage obj)
        {
            // Sum of the two name lengths, which is the same for any two messages Equals accepts;
            // a null FirstName or LastName throws here.
            return (obj.FirstName.Length + obj.LastName.Length);
        }
    }
}
