/*
 * Declares planner-wide options: two display switches, each car's parameters with a default set,
 * and the race duration. Race duration changes and parameter changes each have their own event,
 * alongside property-change notification.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;

namespace BrivoVik.StrategySimulation.Planner
{
    public interface IStrategyPlannerOptions : IBaseOverviewOptions, INotifyPropertyChanged, ISaveableToXML
    {
        public event EventHandler RaceDurationChanged;
        public event EventHandler ParametersChanged;
        

        public bool SimplifiedPitStopOptions { get; }
        public bool ShowSendStrategyButton { get; }
        IList<IStrategyPlannerCarParameters> CarParameters { get; }
        public double RaceDuration { get; }
        IStrategyPlannerCarParameters GetDefaultParameters { get; }

    }
}
