/*
 * Represents a timed sector between a start timing line and an end timing line, with its length,
 * its position index and flags for blocking best times on in and out laps. Json.NET serializes it
 * through the marked properties. Equality is by value over the lines, name, length and index, and
 * TrackDefinition uses this to compare its sector lists element by element.
 */
using Newtonsoft.Json;
using System.Text.Json;

namespace BrivoVik.Core.Definitions.DataContainers;

public class SectorInfo {
    private string mySectorName;
    private string myStartTimeLine;
    private string myEndTimeLine;
    private double mySectorLength;
    private int mySectorIndex;
    private bool myBlockBestOnInLap;
    private bool myBlockBestOnOutLap;
    private string mySectorMathDefinition;
        
    [JsonProperty]
    public string StartTimeLine
    {
        get { return myStartTimeLine; }
        set { myStartTimeLine = value; }
    }
    [JsonProperty]
    public string EndTimeLine
    {
        get { return myEndTimeLine; }
        set { myEndTimeLine = value; }
    }
    [JsonProperty]
    public string SectorName
    {
        get { return mySectorName; }
        set { mySectorName = value; }
    }
    [JsonProperty]
    public double SectorLength
    {
        get { return mySectorLength; }
        set { mySectorLength = value; }
    }
    [JsonProperty]
    public int SectorIndex
    {
        get { return mySectorIndex; }
        set { mySectorIndex = value; }
    }
    [JsonProperty]
    public bool BlockBestOnInLap
    {
        get { return myBlockBestOnInLap; }
        set { myBlockBestOnInLap = value; }
    }
    [JsonProperty]
    public bool BlockBestOnOutLap
    {
        get { return myBlockBestOnOutLap; }
        set { myBlockBestOnOutLap = value; }
    }

    public string SectorMathDefinition
    {
        get { return mySectorMathDefinition; }
        set { mySectorMathDefinition = value; }
    }

    /// <summary>
    /// Leaves every field at its default, including a null math definition and index 0.
    /// </summary>
    public SectorInfo() { }

    /// <summary>
    /// Neither full constructor sets SectorIndex, so it stays 0 until TrackDefinition numbers the
    /// sector by its position in a list.
    /// </summary>
    public SectorInfo(string aSectorName, string aStartTimeLine, string aEndTimeLine, double aSectorLength, bool aBlockBestOnInLap, bool aBlockBestOnOutLap, string aSectorMathDefinition) {
        mySectorName = aSectorName;
        mySectorLength = aSectorLength;
        myStartTimeLine = aStartTimeLine;
        myEndTimeLine = aEndTimeLine;
        myBlockBestOnInLap = aBlockBestOnInLap;
        myBlockBestOnOutLap = aBlockBestOnOutLap;
        mySectorMathDefinition = aSectorMathDefinition;
    }

    public SectorInfo(string aSectorName, string aStartTimeLine, string aEndTimeLine, double aSectorLength, bool aBlockBestOnInLap, bool aBlockBestOnOutLap) {
        mySectorName = aSectorName;
        mySectorLength = aSectorLength;
        myStartTimeLine = aStartTimeLine;
        myEndTimeLine = aEndTimeLine;
        myBlockBestOnInLap = aBlockBestOnInLap;
        myBlockBestOnOutLap = aBlockBestOnOutLap;
        // The shorter constructor stores an empty math definition instead of leaving it null.
        mySectorMathDefinition = "";
    }



    public override bool Equals(object obj) {
        // An object of a derived type never equals a SectorInfo, because the two runtime types
        // must match exactly.
        if (obj == null || this.GetType() != obj.GetType()) {
            return false;
        }
        else {
            SectorInfo info = (SectorInfo)obj;

            // The two block-best flags and the math definition are not compared, and the length is
            // compared as an exact double. For example, two sectors that differ only in that one
            // blocks best on the in lap are equal.
            return this.StartTimeLine == info.StartTimeLine && this.EndTimeLine == info.EndTimeLine && this.SectorName == info.SectorName && this.SectorLength == info.SectorLength && this.SectorIndex == info.SectorIndex;

        }


    }
}
