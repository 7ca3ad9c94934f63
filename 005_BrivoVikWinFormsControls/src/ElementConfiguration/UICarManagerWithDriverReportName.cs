/*
 * Extends the car manager so each car's DriverReportName follows driver messages. Driver option
 * messages record a report name per driver ID and apply it to their car at once. Current-driver
 * and driver messages look the driver's name up in that table and fall back to the raw name. Reset
 * clears the table along with the base state.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;


namespace BrivoVik.WinFormsControls.ElementConfiguration;

public class UICarManagerWithDriverReportName<T> : UICarManager<T>
    where T : BaseUICar, IItemWithDriverReportName
{
    private Dictionary<string, string> _driverReportNameLookup = new();

    public UICarManagerWithDriverReportName(Color aDefaultColour, IList<T> aListOfCars, Func<CarUIUpdateMessage, T> aCarCreator)
        : base(aDefaultColour, aListOfCars, aCarCreator)
    {
    }

    public UICarManagerWithDriverReportName(Color aDefaultColour, IList<T> aListOfCars, Func<CarUIUpdateMessage, T> aCarCreator, Action<T> aCarAdder)
        :base(aDefaultColour, aListOfCars,aCarCreator, aCarAdder)
    {

    }

    public override void Reset()
    {
        base.Reset();
        _driverReportNameLookup.Clear();
    }

    public void HandleCurrentDriverUIUpdateMessage(CurrentDriverUIUpdateMessage message)
    {
        var car = _listOfCars.FirstOrDefault(x => x.CarID == message.ItemID);
        // A message for a car that is not in the list is ignored.
        if (car == null)
        {
            return;
        }

        if (_driverReportNameLookup.ContainsKey(message.DriverName))
        {
            car.DriverReportName = _driverReportNameLookup[message.DriverName];
        }
        else
        {
            car.DriverReportName = message.DriverName;
        }
    }

    public void HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage message)
    {
        // A message carrying this literal report name changes neither the table nor any car.
        if(message.ReportName == "%^&*&^%")
        {
            return;
        }
        // Assigning through the indexer overwrites any earlier report name for the same driver ID,
        // and the table is updated even when no matching car exists.
        _driverReportNameLookup[message.DriverID] = message.ReportName;

        var car = _listOfCars.FirstOrDefault(x => x.CarID == message.ItemID);
        if (car == null)
        {
            return;
        }

        car.DriverReportName = message.ReportName;
    }
    public void HandleDriverUIUpdateMessage(DriverUIUpdateMessage message)
    {
        var car = _listOfCars.FirstOrDefault(x => x.CarID == message.ItemID);
        if (car == null)
        {
            return;
        }

        if (_driverReportNameLookup.ContainsKey(message.DriverName))
        {
            car.DriverReportName = _driverReportNameLookup[message.DriverName];
        }
        else
        {
            car.DriverReportName = message.DriverName;
        }
    }
}
