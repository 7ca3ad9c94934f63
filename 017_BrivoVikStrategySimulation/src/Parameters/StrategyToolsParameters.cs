/*
 * Keeps a named list of parameter sets keyed by car id, with the set named "ALL" as the fallback
 * for any car that has no set of its own, and turns a car's set into simulation race and car
 * parameters. Sets added to the list have their race-duration and parameter-change events
 * re-raised as this object's own, so listeners subscribe in one place. The whole object saves to
 * and loads from an XML file whose root "Parameters" holds a Name element and a ParameterSets
 * element, and file errors are logged rather than thrown.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Xml;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.StrategySimulation;

namespace BrivoVik.StrategySimulation.Parameters;
// This holds everything about the general race and the parameters for cars
public class StrategyToolsParameters
{
    /// <summary>
    /// Shared by all instances and used only by the catch blocks of Save and Load.
    /// </summary>
    private static readonly ExtendedLogger _logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

    /// <summary>
    /// Raised with this object as sender, either relayed from a set in the list or through
    /// RaiseParametersChangedEvent.
    /// </summary>
    public event EventHandler? ParametersChanged;
    public event EventHandler? PitStopValuesChanged;
    
    /// <summary>
    /// Raised only by the Name setter.
    /// </summary>
    public event PropertyChangedEventHandler? PropertyChanged;

    public event EventHandler? RaceDurationChanged;
    
    private string _name = "";

    public string Name
    {
        get => _name;
        set
        {
            // Returning early means assigning the same name raises no PropertyChanged.
            if (value == _name)
                return;
            _name = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Name)));
        }
    }

    /// <summary>
    /// The constructor hooks ListChanged on the list created here; a list assigned later through
    /// this setter is not hooked by this class.
    /// </summary>
    public HHBindingList<StrategyToolsParameterSet> StrategyToolsParameterSets { get; set; } = new HHBindingList<StrategyToolsParameterSet>();

    public StrategyToolsParameters()
    {
        StrategyToolsParameterSets.ListChanged += StrategyToolsParameterSets_ListChanged;
    }

    /// <summary>
    /// The "ALL" set is reached only when no set matches the id; for example, with sets "ALL" and
    /// "12", car "7" gets "ALL". If neither exists, First throws InvalidOperationException.
    /// </summary>
    public StrategyToolsParameterSet GetParametersForCar(string carId)
    {
        // Get the parameter set whose name equals the car id, otherwise the shared one
        return StrategyToolsParameterSets.FirstOrDefault(x => x.Name == carId) ?? StrategyToolsParameterSets.First(x => x.Name == "ALL");
    }

    /// <summary>
    /// Unlike GetParametersForCar, this ignores the "ALL" fallback, so it is true only for a set
    /// dedicated to the car.
    /// </summary>
    public bool ParameterExistsForCar(string carId)
    {
        // Check for a parameter set whose name equals the car id
        return StrategyToolsParameterSets.FirstOrDefault(x => x.Name == carId) != null;
    }


    private void StrategyToolsParameterSets_ListChanged(object? sender, ListChangedEventArgs e)
    {
        switch (e.ListChangedType)
        {
            case ListChangedType.Reset:
                break;
            case ListChangedType.ItemAdded:
                // The added set is read at NewIndex. No case here unsubscribes, so a set removed
                // from the list stays subscribed.
                StrategyToolsParameterSets[e.NewIndex].RaceDurationChanged += StrategyToolsParameters_RaceDurationChanged;
                StrategyToolsParameterSets[e.NewIndex].ParametersChanged += StrategyToolsParameters_ParametersChanged;
                break;
            case ListChangedType.ItemDeleted:
                break;
            case ListChangedType.ItemMoved:
                break;
            case ListChangedType.ItemChanged:
                break;
            case ListChangedType.PropertyDescriptorAdded:
                break;
            case ListChangedType.PropertyDescriptorDeleted:
                break;
            case ListChangedType.PropertyDescriptorChanged:
                break;
            default:
                break;
        }
    }

    private void StrategyToolsParameters_ParametersChanged(object? sender, EventArgs e)
    {
        // Re-raised with this object as sender, so listeners never see which set changed.
        ParametersChanged?.Invoke(this, e);
    }

    private void StrategyToolsParameters_RaceDurationChanged(object? sender, System.EventArgs e)
    {
        RaceDurationChanged?.Invoke(this, e);
    }
    
    public void UpdateRaceLength(double aRaceLength)
    {
        foreach (StrategyToolsParameterSet strategyToolsParameters in StrategyToolsParameterSets)
        {
            // Comparing first means the setter runs only on sets whose duration differs exactly
            // from the new value.
            if (strategyToolsParameters.RaceDurationHours != aRaceLength)
                strategyToolsParameters.RaceDurationHours = aRaceLength;
        }
    }

    public void RaiseParametersChangedEvent()
    {
        ParametersChanged?.Invoke(this, new EventArgs());
    }
    public void RaiseDurationChangedEvent()
    {
        RaceDurationChanged?.Invoke(this, new EventArgs());
    }
    
    public SimulationRaceParameters GetSimulationRaceParameters(string carId)
    {
        // Falls back to the "ALL" set and throws the same way as GetParametersForCar when neither
        // exists.
        return GetParametersForCar(carId).GetSimulationRaceParameters();
    }
    
    public SimulationCarParameters GetSimulationCarParameters(string carId, Guid currentEngineMapId)
    {
        return GetParametersForCar(carId).GetSimulationCarParameters(currentEngineMapId);
    }
    #region Save and Load

    public void Save(string path)
    {
        try
        {
            XmlWriterSettings settings = new();
            settings.Indent = true; // Use indentation.
            settings.CloseOutput = true; // Ensure the writer is closed when done.

            // Create XML writer.
            using (XmlWriter writer = XmlWriter.Create(path, settings))
            {
                XmlDocument doc = new XmlDocument();
                XmlElement aElement = doc.CreateElement("Parameters");
                // The element is created by doc, so SaveToXML can build its children through
                // element.OwnerDocument.
                SaveToXML(aElement);
                doc.AppendChild(aElement);
                doc.WriteTo(writer);
            }
        }
        catch (Exception ex)
        {
            // The exception is logged and swallowed, so the caller gets no sign that saving
            // failed.
            _logger.Error(ex, "{D1CA1B53-179B-48ED-A5BB-EC06B5366FD3}", "Error Saving Strategy Parameters");
        }
    }

    public void Load(string path)
    {
        try
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            // If the root is not "Parameters", baseNode is null, and the resulting exception is
            // caught and logged below.
            XmlNode? baseNode = doc.SelectSingleNode("Parameters");
            LoadFromXML((XmlElement)baseNode!);
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "{BA11ECF5-3ADD-42D6-AA2C-C56D35F45759}", "Error Loading Strategy Parameters");
        }
    }

    public void SaveToXML(XmlElement element)
    {
        XMLHelperFunctions.WriteToXML("Name", Name, element);

        XmlElement p = element.OwnerDocument.CreateElement("ParameterSets");
        element.AppendChild(p);

        // Each set is written as a "ParameterSet" child of ParameterSets, and the Cast requires
        // every set to implement ISaveableToXML.
        XMLHelperFunctions.SaveISaveableList(StrategyToolsParameterSets.Cast<ISaveableToXML>().ToList(), p, "ParameterSet");
    }
    public void LoadFromXML(XmlElement element)
    {
        // The foreach casts every child node to XmlElement, so a comment or text node here throws;
        // element names other than the two below are ignored.
        foreach (XmlElement aElement in element.ChildNodes)
        {
            switch(aElement.Name)
            {
                case "Name":
                    Name = aElement.InnerText;
                    break;
                case "ParameterSets":
                    XMLHelperFunctions.LoadISaveableList(StrategyToolsParameterSets, aElement, "ParameterSet");
                    break;
            }
        }
    }
    #endregion
}
