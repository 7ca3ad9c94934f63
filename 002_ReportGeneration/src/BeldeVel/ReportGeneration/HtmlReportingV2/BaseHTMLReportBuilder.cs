/*
 * Turns lists of display items into an HtmlReport for one of three layouts (sidebar, paged or
 * post-event) and writes it to an HTML file. Each builder keys the items by their position in the
 * input, counting from 0, rather than by their own Id, and names the layout in Report.Layout. All
 * three layouts end in ExportReport. It serializes the report with Json.NET, inserts the result
 * into the report_template resource as a script assignment to window.HHData, and stores the
 * written path in _filePath.
 */
using BeldeVel.ReportGeneration.Properties;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace BeldeVel.ReportGeneration.HtmlReportingV2
{
    public abstract class BaseHTMLReportBuilder : IHTMLReportBuilder
    {
        /// <summary>
        /// Path of the last file that ExportReport wrote; it is set only after the write returns.
        /// </summary>
        protected string _filePath;

        public virtual void BuildSideBarReport(string aFilePath, string aTitle, string aSideBarTitle, List<IDisplayItem> displayItems, List<IDisplayItemsGroup> displayItemGroups, bool hideSideBar = false)
        {
            // Items are keyed by their list position, so an item's own Id never affects its key;
            // e.g. three items give keys 0, 1 and 2 and an Order of [0, 1, 2].
            DisplayItems vDisplayItems = new DisplayItems { 
                Items = new Dictionary<int, IDisplayItem>(), 
                Order = new int[displayItems.Count] 
            };
            var vProcessIndex = 0;
            foreach (var vDisplayItem in displayItems) 
            { 
                vDisplayItems.Items[vProcessIndex] = vDisplayItem;
                vDisplayItems.Order[vProcessIndex] = vProcessIndex;
                vProcessIndex++;
            }

            // displayItemGroups are passed on unchanged; their DisplayItemsById values are not
            // checked against the position keys built above.
            var vReport = new HtmlReport
            {
                Report = new ReportProperties
                {
                    Layout = "sidebar"
                },
                DisplayItems = vDisplayItems,
                SideBarLayout = new SideBarLayout
                {
                    Logo = "",
                    SideBarTitle = aSideBarTitle,
                    Title = aTitle,
                    HideSideBar = hideSideBar,
                    DisplayItemGroups = displayItemGroups
                }
            };

            ExportReport(vReport, aFilePath);
        }

        public virtual void BuildPagedReport(string aFilePath, string aTitle, List<IDisplayItem> aListOfDisplayItems)
        {
            // Defaults for the short overload: a grey header, dark text, a white footer and menu,
            // and no logo. FooterDate and TotalPages are left unset (null and 0).
            var vPageLayout = new PageLayoutOptions
            {
                HeaderBgColor = "#e6e6e6",
                FooterTextColor = "#212121",
                HeaderTextColor = "#212121",
                FooterBgColor = "white",
                HeaderLogo = "", 
                MenuBgColor = "white",
                MenuTextColor = "black",
                Title = aTitle
            };
            // LandscapeReport keeps its default, so every page of this report is landscape.
            BuildPagedReport(aFilePath, aTitle, aListOfDisplayItems, vPageLayout);
        }

        public virtual void BuildPagedReport(string aFilePath, string aTitle, List<IDisplayItem> aListOfDisplayItems, IPageLayoutOptions aPageLayoutOptions, bool LandscapeReport = true)
        {
            var vItems = new Dictionary<int, IDisplayItem>();
            var vOrders = new List<int>();
            var vPages = new Dictionary<int, IPage>();
            // One page per item: the item at index i gets key i and page id i, holds only item i,
            // uses the item's Name as its header and is numbered i + 1. For example, the third
            // item becomes page 3.
            for (int vOrder = 0; vOrder < aListOfDisplayItems.Count; vOrder++)
            {
                vItems.Add(vOrder, aListOfDisplayItems[vOrder]);
                vOrders.Add(vOrder);
                vPages.Add(vOrder, new Page
                {
                    id = vOrder,
                    DisplayItemsById = [vOrder],
                    HeaderText = aListOfDisplayItems[vOrder].Name,
                    FooterText = "CONFIDENTIAL",
                    PageNumber = vOrder + 1,
                    Landscape = LandscapeReport
                });
            }
                

            // The same vOrders list is used as PageOrder and, copied to an array, as
            // DisplayItems.Order.
            var vReport = new HtmlReport
            {
                Report = new ReportProperties
                {
                    Layout = "paged"
                },
                DisplayItems = new DisplayItems
                {
                    Items = vItems,
                    Order = vOrders.ToArray()
                },
                PagedLayout = new PagedLayout
                {
                    Options = aPageLayoutOptions,
                    PageOrder = vOrders,
                    Pages = vPages
                }
            };

            ExportReport(vReport, aFilePath);
        }

        public virtual void BuildPostEventReport(string aFilePath, string aTitle, DisplayItem displayItem, Dictionary<string, string> logoMap)
        {
            // The single item always gets key 0, and DisplayItemId below points to that key.
            var vItems = new Dictionary<int, IDisplayItem> { { 0, displayItem } };

            var vReport = new HtmlReport
            {
                Report = new ReportProperties
                {
                    Layout = "postevent",
                    LogoMap = logoMap
                },
                DisplayItems = new DisplayItems
                {
                    Items = vItems,
                    Order = [0]
                },
                PostEventReportLayout = new PostEventReportLayout
                {
                    DisplayItemId = 0,
                    Title = aTitle
                }
            };

            ExportReport(vReport, aFilePath);
        }

        /// <summary>
        /// Every "// HH_DATA" in the template is replaced; if the template has none, the file is
        /// just the template. File.WriteAllText creates the file or overwrites an existing one.
        /// </summary>
        private void ExportReport(HtmlReport aReport, string aFilePath)
        {
            //
            // Serialize the object to JSON
            //
            var json = JsonConvert.SerializeObject(aReport);
            var template = Properties.Resources.report_template;

            //
            // Write the JSON to the file
            //
            string jsonObject = $"{"window.HHData = "}{json}{";"}";
            File.WriteAllText(aFilePath, template.Replace("// HH_DATA", jsonObject));
            _filePath = aFilePath;
        }
    }
}
