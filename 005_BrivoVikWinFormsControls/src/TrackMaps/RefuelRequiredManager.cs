/*
 * Tracks per-car stint and lap counts and works out each car's refuel time from strategy
 * parameters. Messages arrive through ReceiveUIUpdateMessage and are routed by type. Car messages
 * create entries; lap, estimate and status messages update them and recompute the stored refuel
 * time; a reset drops every car. Rates and stint lengths come from the last manual strategy
 * message, so until one arrives refuel times stay at double.MaxValue.
 */
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

using System;
using System.Collections.Generic;
using System.Linq;

namespace BrivoVik.WinFormsControls.TrackMaps;

public class RefuelRequiredManager
{
    /// <summary>
    /// Keyed by car ID. Only car messages add entries, so other messages for an unknown car are
    /// ignored.
    /// </summary>
    Dictionary<string, CarContainer> _cars = new Dictionary<string, CarContainer>();

    /// <summary>
    /// Null until a manual strategy message arrives, then replaced whole by each new one.
    /// </summary>
    private StrategyParameterContainer<double> _refuelRates;
    private StrategyParameterContainer<int> _stintLengths;

    public void HandleManualStrategyParameterUIUpdateMessage(ManualStrategyParameterUIUpdateMessage aMessage)
    {
        _refuelRates = aMessage.RefuelRates;
        _stintLengths = aMessage.StintLengthParameters;
    }

    public void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
    {
        // The first message adds the car with its category. Later ones replace the category unless
        // it equals the literal string checked below.
        if (!_cars.ContainsKey(aMessage.ItemID))
        {
            _cars.Add(aMessage.ItemID, new CarContainer(aMessage.ItemID, aMessage.CategoryString));
        }
        else
        {
            if (aMessage.CategoryString != "%^&*&^%")
            {
                _cars[aMessage.ItemID].CategoryID = aMessage.CategoryString;
            }
        }
    }

    public void HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage)
    {
        if (!_cars.ContainsKey(aMessage.ItemID))
        {
            return;
        }

        // Stores the message's stint lap number plus one (4 becomes 5) before the refuel time is
        // recomputed.
        _cars[aMessage.ItemID].StintLapNumber = aMessage.StintLapNumber + 1;
        _cars[aMessage.ItemID].NumberOfLapsCompleted = aMessage.LapNumber;

        _cars[aMessage.ItemID].UpdateRefuelTimeRequired(_refuelRates, _stintLengths);
    }

    public void HandleResetUIUpdateMessage()
    {
        _cars.Clear();
    }

    public void HandleEstimatedTimeRemainingUIUpdateMessage(EstimatedTimeRemainingUIUpdateMessage aMessage)
    {
        if (!_cars.ContainsKey(aMessage.ItemID))
        {
            return;
        }

        // int.MaxValue in the message means no estimate, so the stored value is kept.
        if (aMessage.EstimatedNumberOfLapsInMaxStint != int.MaxValue)
        {
            _cars[aMessage.ItemID].MaxNumberOfLapsInStint = aMessage.EstimatedNumberOfLapsInMaxStint;
        }

        if (aMessage.EstimatedNumberOfTotalLaps != int.MaxValue)
        {
            _cars[aMessage.ItemID].EstimatedNumberOfLapsInRace = aMessage.EstimatedNumberOfTotalLaps;
        }

        _cars[aMessage.ItemID].UpdateRefuelTimeRequired(_refuelRates, _stintLengths);
    }

    /// <summary>
    /// Each car's message goes through the single-car handler, so unknown cars in it are skipped.
    /// </summary>
    public void HandleFullFieldEstimatedTimeRemainingUIUpdateMessage(FullFieldEstimatedTimeRemainingUIUpdateMessage aMessage)
    {
        foreach (var individualCarMessage in aMessage.CarEstimatedTimingRemainingMessages)
        {
            HandleEstimatedTimeRemainingUIUpdateMessage(individualCarMessage);
        }
    }

    /// <summary>
    /// DriverInCar or Racing restarts the stint at lap 1 and recomputes the refuel time; any other
    /// status changes nothing.
    /// </summary>
    private void HandleCarStatusUIUpdateMessage(CarStatusUIUpdateMessage carStatusUIUpdateMessage)
    {
        if (!_cars.TryGetValue(carStatusUIUpdateMessage.ItemID, out var myCarContainer))
        {
            return;
        }

        if (carStatusUIUpdateMessage.CarStatus == BrivoVik.Core.Definitions.Enums.eCarStatus.DriverInCar || carStatusUIUpdateMessage.CarStatus == BrivoVik.Core.Definitions.Enums.eCarStatus.Racing)
        {
            myCarContainer.StintLapNumber = 1; //set so only one lap is added to stint due to lap UIUpdate messages
            myCarContainer.UpdateRefuelTimeRequired(_refuelRates, _stintLengths);
        }
    }

    /// <summary>
    /// Dispatches on the runtime type; the first matching branch wins and other message types are
    /// ignored.
    /// </summary>
    public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage)
    {
        if (aMessage is LapUIUpdateMessage message1)
        {
            HandleLapUIUpdateMessage(message1);
        }
        else if (aMessage is CarUIUpdateMessage message)
        {
            HandleCarUIUpdateMessage(message);
        }
        else if (aMessage is EstimatedTimeRemainingUIUpdateMessage message3)
        {
            HandleEstimatedTimeRemainingUIUpdateMessage(message3);
        }
        else if (aMessage is FullFieldEstimatedTimeRemainingUIUpdateMessage message4)
        {
            HandleFullFieldEstimatedTimeRemainingUIUpdateMessage(message4);
        }
        else if (aMessage is ResetUIUpdateMessage)
        {
            HandleResetUIUpdateMessage();
        }
        else if (aMessage is ManualStrategyParameterUIUpdateMessage message5)
        {
            HandleManualStrategyParameterUIUpdateMessage(message5);
        }
        else if (aMessage is CarStatusUIUpdateMessage message6)
        {
            HandleCarStatusUIUpdateMessage(message6);
        }
    }

    /// <summary>
    /// Returns int.MaxValue for an unknown car, and for a known car before its first lap or status
    /// message.
    /// </summary>
    public int GetStintLapsForCar(string aCarID)
    {
        if (!_cars.ContainsKey(aCarID))
        {
            return int.MaxValue;
        }

        return _cars[aCarID].StintLapNumber;
    }

    /// <summary>
    /// A stint lap number other than int.MaxValue gives a fresh value for that lap and
    /// lapsCompleted; otherwise the stored RefuelTimeRequired is returned.
    /// </summary>
    public double GetRefueltimeForCar(string aCarID, int stintLapNumber, int lapsCompleted)
    {
        if (!_cars.ContainsKey(aCarID))
        {
            return double.MaxValue;
        }
        else if (stintLapNumber != int.MaxValue)
        {
            return _cars[aCarID].GetLapRefuelRate(_refuelRates, stintLapNumber, lapsCompleted);
        }


        return _cars[aCarID].RefuelTimeRequired;
    }

    /// <summary>
    /// int.MaxValue and double.MaxValue defaults mean a value is not known yet.
    /// </summary>
    private class CarContainer
    {
        public CarContainer(string aCarID, string aCategoryID)
        {
            CarID = aCarID;
            CategoryID = aCategoryID;
        }

        public string CarID { get; set; }
        public string CategoryID { get; set; }
        public int StintLapNumber { get; set; } = int.MaxValue;
        public int MaxNumberOfLapsInStint { get; set; } = int.MaxValue;
        public int EstimatedNumberOfLapsInRace { get; set; } = int.MaxValue;
        public int NumberOfLapsCompleted { get; set; } = int.MaxValue;
        public double RefuelTimeRequired { get; set; } = double.MaxValue;

        /// <summary>
        /// Needs rates and a known stint lap. A positive stint length from the parameters replaces
        /// MaxNumberOfLapsInStint, and the stored time changes only when the rate is zero or more
        /// and not double.MaxValue.
        /// </summary>
        public void UpdateRefuelTimeRequired(StrategyParameterContainer<double> aRefuelRates, StrategyParameterContainer<int> aStintLengths)
        {
            if (aRefuelRates != null && StintLapNumber != int.MaxValue)
            {
                double rate = aRefuelRates.GetValue(CategoryID, CarID, "");

                if (aStintLengths != null)
                {
                    int aStintLength = aStintLengths.GetValue(CategoryID, CarID, "");
                    if (aStintLength != int.MaxValue && aStintLength > 0)
                    {
                        MaxNumberOfLapsInStint = aStintLength;
                    }
                }

                if (rate >= 0.0 && rate != double.MaxValue)
                {
                    RefuelTimeRequired = GetLapRefuelRate(aRefuelRates, int.MaxValue, int.MaxValue);
                }
            }
        }

        public double GetLapRefuelRate(StrategyParameterContainer<double> aRefuelRates, int stintLapNumber, int lapsCompleted)
        {
            // Passing int.MaxValue for either argument means the stored value is used.
            if (stintLapNumber == int.MaxValue)
            {
                stintLapNumber = StintLapNumber;
            }

            if (lapsCompleted == int.MaxValue)
            {
                lapsCompleted = NumberOfLapsCompleted;
            }

            if (aRefuelRates != null && stintLapNumber != int.MaxValue)
            {
                double rate = aRefuelRates.GetValue(CategoryID, CarID, "");

                if (rate >= 0.0 && rate != double.MaxValue)
                {
                    // When the estimates are known and fewer race laps remain than a full stint,
                    // only laps beyond the current stint count. With a 30-lap stint, stint lap 10,
                    // and 75 of 100 laps done, 25 remain and the stint covers 20, so 5 laps at
                    // rate 2.0 give 10.0.
                    if (MaxNumberOfLapsInStint > 0 && MaxNumberOfLapsInStint != int.MaxValue && EstimatedNumberOfLapsInRace != int.MaxValue && NumberOfLapsCompleted != int.MaxValue)
                    {
                        int lapsRemainingInRace = EstimatedNumberOfLapsInRace - lapsCompleted;
                        if (MaxNumberOfLapsInStint > lapsRemainingInRace)
                        {
                            int numberOfLapsRemainingInStint = Math.Max(MaxNumberOfLapsInStint - stintLapNumber, 0);
                            int aTotalNumberOfLapsToRefuel = lapsRemainingInRace - numberOfLapsRemainingInStint;

                            if (aTotalNumberOfLapsToRefuel <= 0)
                            {
                                return 0.0;
                            }
                            return aTotalNumberOfLapsToRefuel * rate;
                        }
                        else
                        {
                            // Otherwise the time scales with laps into the stint: stint lap 10 at
                            // rate 2.0 gives 20.0.
                            return stintLapNumber * rate;
                        }
                    }
                    else
                    {
                        // The same rule applies when a stint or race estimate is still unknown.
                        return stintLapNumber * rate;
                    }
                }
            }

            // Returns double.MaxValue when rates are missing, the stint lap is unknown, or the
            // rate is negative or double.MaxValue.
            return double.MaxValue;
        }
    }
}
