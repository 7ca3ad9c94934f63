/*
 * Carries one averaged or best-X figure for a car or driver: the value, how many items went into
 * it, a worst value, a ValueTypeEnum, a CalculationTypeEnum, a sector index and name, and a
 * competitor level. MessageTypeEnum gives the message's role. One constructor builds an Invalidate
 * message with placeholder values. The other sets every property, and Clone uses that one.
 */
using BrivoVik.Core.Definitions.Enums;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

public class XBestAverageUIUpdateMessage : BaseUIUpdateMessage
{
    /// <summary>
    /// The three nested enums take implicit values from zero in declaration order, so inserting or
    /// reordering members renumbers the later ones for any code that stores or compares the
    /// numbers.
    /// </summary>
    public enum MessageTypeEnum
    {
        Update,
        Invalidate,
        CalculationValue,
        XBestLapsAverage,
        text,
        Average,
        CarData,
        SpeedtrapMessage,
    };

    public enum ValueTypeEnum
    {
        Lap,
        Sector,
        NonTrackSector,
        SpeedTrap,
        Laps,
        LapTime,
        SectorTime,
        SpeedTrapDelta,
        BestLapTime,
        FirstSector,
        SecondSector,
        X_Best,
        X_Average,
        Driver,
        NonTrack,
        TopSpeed,
        AverageOfLap,
        Time,
        Valid,
        eSpeed,
    };

    public enum CalculationTypeEnum
    {
        XBest,
        XBestPercent,
        MovingAverage,
        BestXAverage,
        BestXPercentAverage,
        NormalAverage,
        XPercentBestLapAverage,
        ArithmeticMean,
        GeometricMean,
        ActualAverageTime,
        QualifyingAverageTime,
        NoSC_FCY_VSC_SweepClean_BestXAverageTime,
        Time,
        PercentBest,
        InX,
        X_Best_Lap_Average,
        XBestLapsAverage,
        XPercentBestLapsAverage,
        xpercentBest,
        BestLapAverage,
        BestXPercentLapAverage,
        ThirtySecondMovingAverage,
        eBestX,
        eBestXPercent,
        eMovingAverage,
    };

    public double AverageValue { get; set; }
    public int NumberOfItemsInCalculation { get; set; }
    public MessageTypeEnum MessageType { get; set; }
    public ValueTypeEnum ValueType { get; set; }
    public int SectorIndex { get; set; }
    public string SectorName { get; set; }
    public bool IsCalculationValid { get; set; }
    public CalculationTypeEnum CalculationType { get; set; }

    public string DriverID { get; set; }

    public double WorstValue { get; set; }

    public eCompetitorLevel CompetitorLevel { get; set; }

    public XBestAverageUIUpdateMessage() : base("")
    {
    }

    /// <summary>
    /// Builds an Invalidate message: AverageValue and WorstValue become double.MaxValue, the item
    /// count becomes -1 and IsCalculationValid becomes false. The value type, sector, calculation
    /// type, level and driver are taken from the arguments.
    /// </summary>
    public XBestAverageUIUpdateMessage(string aCarID, Guid aTargetControlID, ValueTypeEnum aValueType,
        int aSectorIndex, string aSectorName,
        CalculationTypeEnum aCalculationType, eCompetitorLevel aLevel, string aDriverID) : base(aCarID,
        aTargetControlID, Guid.Empty)
    {
        AverageValue = double.MaxValue;
        NumberOfItemsInCalculation = -1;
        MessageType = MessageTypeEnum.Invalidate;
        ValueType = aValueType;
        SectorIndex = aSectorIndex;
        SectorName = aSectorName;
        IsCalculationValid = false;
        CalculationType = aCalculationType;
        CompetitorLevel = aLevel;
        DriverID = aDriverID;
        WorstValue = double.MaxValue;
    }


    /// <summary>
    /// Sets every property from its arguments; the sender passed to the base is always Guid.Empty.
    /// </summary>
    public XBestAverageUIUpdateMessage(string aCarID, Guid aTargetControlID, double aAverageValue,
        int aNumberOfItemsInCalculation,
        MessageTypeEnum aMessageType, ValueTypeEnum aValueType,
        int aSectorIndex, string aSectorName, bool aIsCalculationValid, CalculationTypeEnum aCalculationType,
        eCompetitorLevel aLevel, string aDriverID, double aWorstValue) : base(aCarID,
        aTargetControlID, Guid.Empty)
    {
        AverageValue = aAverageValue;
        NumberOfItemsInCalculation = aNumberOfItemsInCalculation;
        MessageType = aMessageType;
        ValueType = aValueType;
        SectorIndex = aSectorIndex;
        SectorName = aSectorName;
        IsCalculationValid = aIsCalculationValid;
        CalculationType = aCalculationType;
        CompetitorLevel = aLevel;
        DriverID = aDriverID;
        WorstValue = aWorstValue;
    }

    /// <summary>
    /// Copies all properties through the full constructor, so an invalidation message clones as
    /// Invalidate with the same MaxValue and -1 placeholders.
    /// </summary>
    public override Interfaces.IUIUpdateMessage Clone()
    {
        return new XBestAverageUIUpdateMessage(myItemID, myTargetControlID, AverageValue,
            NumberOfItemsInCalculation, MessageType, ValueType, SectorIndex, SectorName, IsCalculationValid,
            CalculationType, CompetitorLevel, DriverID, WorstValue);
    }
}
