/*
 * Builds one car's bundle of strategy-planner parameters from a StrategyToolsParameters source.
 * The constructor looks up the car's data by id and copies its engine maps and tyre specs into
 * Guid-keyed dictionaries. It also wraps each entry in a lightweight planner object that exposes
 * its name and Guid, plus fuel consumption and lap-time delta for engine maps. The first
 * dictionary value becomes the default engine map and the default tyre spec. The default engine
 * map's Guid selects the simulation car parameters, while the race parameters are fetched by car
 * id alone.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

using System.Drawing;

using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation;
using BrivoVik.StrategySimulation.Parameters;


namespace BrivoVik.StrategySimulation.Planner
{
    public class StrategyPlannerCarParameters : IStrategyPlannerCarParameters, ISaveableToXML
    {
        /// <summary>
        /// A new Guid is generated for each instance, so two objects built for the same CarId have
        /// different Guids.
        /// </summary>
        public Guid Guid { get; } = Guid.NewGuid();

        public string Name { get; }

        public Color Colour { get; }

        public Dictionary<Guid, EngineMapParameters> EngineMapDictionary { get; }

        public Dictionary<Guid, TyreSpecParameters> TyreDictionary { get; }

        public SimulationCarParameters CarParameters { get; }

        public SimulationRaceParameters RaceParameters { get; }

        public IStrategyPlannerEngineMapParameters DefaultEngineMap { get; }
        public IStrategyPlannerTyreSpecParameters DefaultTyreSpec { get; }

        public IList<IStrategyPlannerEngineMapParameters> EngineMaps { get; }
        public IList<IStrategyPlannerTyreSpecParameters> TyreSpecs { get; }


        public StrategyPlannerCarParameters(StrategyToolsParameters aParameters, string CarId)
        {
            // The car's data is fetched once here, and every property below is derived from it.
            var data = aParameters.GetParametersForCar(CarId);

            Name = CarId;
            Colour = data.Colour;

            // Engine Map stuff.
            {
                EngineMapDictionary = new Dictionary<Guid, EngineMapParameters>();
                EngineMaps = new List<IStrategyPlannerEngineMapParameters>();
                foreach (var myEngineData in data.EngineMapsBindable)
                {
                    // Dictionary.Add throws ArgumentException when two engine maps share an Id;
                    // the same holds for tyre specs below.
                    EngineMapDictionary.Add(myEngineData.Id, myEngineData);
                    EngineMaps.Add(new StrategyPlannerEngineParameters(myEngineData));
                }
            }

            // Tyre Details.
            {
                TyreDictionary = new Dictionary<Guid, TyreSpecParameters>();
                TyreSpecs = new List<IStrategyPlannerTyreSpecParameters>();
                if (data.TyreSpecsBindable.Count > 0)
                {
                    foreach (var myTyreData in data.TyreSpecsBindable)
                    {
                        TyreDictionary.Add(myTyreData.Id, myTyreData);
                        TyreSpecs.Add(new StrategyPlannerTyreParameters(myTyreData));
                    }
                }
            }

            // With no engine maps, DefaultEngineMap and CarParameters stay null; with no tyre
            // specs, DefaultTyreSpec stays null.
            if (EngineMapDictionary.Values.Count > 0)
            {
                // A fresh wrapper is built here rather than reusing the one in EngineMaps, so
                // DefaultEngineMap is a separate object that carries the same Guid.
                DefaultEngineMap = new StrategyPlannerEngineParameters(EngineMapDictionary.Values.FirstOrDefault());
                CarParameters = aParameters.GetSimulationCarParameters(CarId, DefaultEngineMap.Guid);
            }
            if (TyreDictionary.Values.Count > 0)
            {
                DefaultTyreSpec = new StrategyPlannerTyreParameters(TyreDictionary.Values.FirstOrDefault());
            }
            // Race parameters depend only on the car id, so they are fetched even when the car has
            // no engine maps or tyre specs.
            RaceParameters = aParameters.GetSimulationRaceParameters(CarId);
        }

        public void LoadFromXML(XmlElement anElement)
        {
        }

        public void SaveToXML(XmlElement anElement)
        {
        }
    }

    /// <summary>
    /// Keeps only the name and Id of the source tyre spec. Guid has a setter, so it can be
    /// reassigned later without touching the source object.
    /// </summary>
    internal class StrategyPlannerTyreParameters : IStrategyPlannerTyreSpecParameters, ISaveableToXML
    {
        public StrategyPlannerTyreParameters(TyreSpecParameters aTyreParameter)
        {
            Name = aTyreParameter.Name;
            Guid = aTyreParameter.Id;
        }

        public string Name { get; }

        public Guid Guid { get; set; }

        public void LoadFromXML(XmlElement anElement)
        {
        }

        public void SaveToXML(XmlElement anElement)
        {
        }
    }

    /// <summary>
    /// Copies the name, fuel consumption, lap-time delta and Id from the source engine map when it
    /// is built. Later changes to the source's doubles or name are not reflected here.
    /// </summary>
    internal class StrategyPlannerEngineParameters : IStrategyPlannerEngineMapParameters, BeldeVel.StrategySimulation.Parameters.IEngineMapParameters, ISaveableToXML
    {
        public string Name { get; }

        public Guid Guid { get; set; }
        public double GreenFuelConsumption { get; }

        public double LapTimeDelta { get; }

        public StrategyPlannerEngineParameters(EngineMapParameters anEngineMap)
        {
            Name = anEngineMap.Name;
            GreenFuelConsumption = anEngineMap.GreenFuelConsumption;
            LapTimeDelta = anEngineMap.LapTimeDelta;
            Guid = anEngineMap.Id;
        }

        public void LoadFromXML(XmlElement anElement)
        {
        }

        public void SaveToXML(XmlElement anElement)
        {
        }
    }
}
