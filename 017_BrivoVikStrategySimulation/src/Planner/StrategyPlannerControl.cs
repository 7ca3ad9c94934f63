using System;
using System.Windows.Forms;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

namespace BrivoVik.StrategySimulation.Planner
{
    /// <summary>
    /// One race scenario of the strategy planner worksheet (one tab): its name and the strategy
    /// overview that plans and simulates the cars' strategies. The worksheet hands the race
    /// duration in hours; the overview counts in seconds.
    /// </summary>
    public class StrategyPlannerControl : UserControl, ISaveableToXML
    {
        private readonly StrategyPlannerOverview _overview;

        public StrategyPlannerControl(IStrategyPlannerOptions options, double raceDurationHours)
        {
            _overview = new StrategyPlannerOverview(options, raceDurationHours * 3600) { Dock = DockStyle.Fill };
            Controls.Add(_overview);
        }

        public string StrategyName { get; set; } = "";

        public StrategyPlannerOverview Overview => _overview;

        public void UpdateSessionLength(double raceDurationHours)
        {
            _overview.SetRaceDuration(raceDurationHours * 3600, aSendMessage: false);
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            _overview.ReceiveUIUpdateMessage(anUpdateMessage);
        }

        public void SaveToXML(XmlElement element)
        {
            XmlElement nameEle = element.OwnerDocument.CreateElement("StrategyName");
            nameEle.InnerText = StrategyName;
            element.AppendChild(nameEle);

            XmlElement overviewEle = element.OwnerDocument.CreateElement("Overview");
            element.AppendChild(overviewEle);
            _overview.SaveToXML(overviewEle);
        }

        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlNode node in element.ChildNodes)
            {
                if (node.Name == "StrategyName")
                    StrategyName = node.InnerText;
                else if (node.Name == "Overview")
                    _overview.LoadFromXML((XmlElement)node);
            }
        }
    }
}
