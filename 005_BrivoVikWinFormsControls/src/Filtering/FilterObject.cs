/*
 * Holds one race filter: selected cars, categories and car/driver pairs, rating and class-leader
 * switches, and the checks that decide whether a car or driver passes. Live UI update messages
 * build CurrentSessionCategories, a category, car and driver tree of what the session has shown,
 * auto-selecting each category the first time it is ever seen. Message-driven changes go through a
 * 200 ms WinForms timer that folds bursts into one FilterTreeStructureChanged and one
 * FilterChanged, while setters and loads raise events at once. Selections and switches round-trip
 * through a Filter XML element via SaveXML and LoadXML; the session tree is not written.
 */
using BeldeVel.Core;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System.Xml;

namespace BrivoVik.WinFormsControls.Filtering
{
    /// <summary>
    /// FilterObject class
    /// </summary>
    public class FilterObject : IProjectObject, IUIUpdateControl
    {
        #region Events
        /// <summary>
        /// Raised only by RaiseAddFilterToProject, with this object as the payload.
        /// </summary>
        public event EventHandler<AddFilterToProjectEventArgs> AddFilterToProject;
        /// <summary>
        /// Raised at once by the driver display setters, LoadFromString and
        /// ApplyFilterProjectObjectToControl, and after the throttle timer ticks for message-driven
        /// changes; the args say which.
        /// </summary>
        public event EventHandler<FilterChangedEventArgs> FilterChanged;
        /// <summary>
        /// The payload is a snapshot of the XML taken when RaiseApplyFilterToAllControls runs, so
        /// later edits to this object do not change it.
        /// </summary>
        public event EventHandler<ApplyFilterToAllControlsEventArgs> ApplyFilterToAllControls;
        #endregion
        #region private/internal member variables
        /// <summary>
        /// Backing fields so the setters below can return without raising events when the value is
        /// unchanged.
        /// </summary>
        private bool _showDriverNameSelections;
        private bool _showDriverRatingSelections;
        #endregion
        #region Constructors
        // constructor - a new filter has zero objects in all its lists
        public FilterObject()
        {
            ListOfDrivers = new List<(String, String)>();
            ListOfCars = new List<string>();
            ListOfCategories = new List<string>();
            ShowClassLeaders = false;
            _listOfKnownCategories = new List<string>();
            // The timer is created here but only started by the throttled helpers, so both
            // constructors must call this before any update message arrives.
            InitializeThrottleTimers();
        }

        /// <summary>
        /// Used by Clone; the lists are kept as given, so Clone passes fresh copies to keep the two
        /// filters independent.
        /// </summary>
        private FilterObject(List<(String, String)> drivers, List<string> aListOfCars, List<string> aListOfCategories,
                             bool aShowClassLeaders, List<string> aListOfKnownCategories, List<FilterObjectCategory> currentSessionCategories)
        {
            ListOfDrivers = drivers;
            ListOfCars = aListOfCars;
            ListOfCategories = aListOfCategories;
            ShowClassLeaders = aShowClassLeaders;
            _listOfKnownCategories = aListOfKnownCategories;
            CurrentSessionCategories = currentSessionCategories;
            InitializeThrottleTimers();
        }

        #endregion

        #region public members

        /// <summary>
        /// Each entry is (car id, driver id); IsDriverSelected needs both to match, so the same
        /// driver id under another car is not selected.
        /// </summary>
        public List<(String,String)> ListOfDrivers { get; set; }
        public List<string> ListOfCars { get; set; }
        /// <summary>
        /// Selected category ids; AutoSelectUnknownCategory adds to this the first time a category
        /// is seen.
        /// </summary>
        public List<string> ListOfCategories { get; set; }
        /// <summary>
        /// Saved and loaded with the filter; ShouldCarBeShown does not read it and uses
        /// ClassesToShowLeader instead.
        /// </summary>
        public bool ShowClassLeaders { get; set; }
        public bool ShowInCar { get; set; }

        public bool ShowDriverNameSelections
        {
            get { return _showDriverNameSelections; }
            set
            {
                // Assigning the current value returns here, so no structure or filter events are
                // raised.
                if (_showDriverNameSelections.Equals(value))
                    return;
                _showDriverNameSelections = value;
                // Raised directly, not through the throttle, and before FilterChanged, so
                // listeners rebuild the tree before the filter change arrives.
                FilterTreeStructureChanged?.Invoke(this, new EventArgs());
                RaiseFilterChanged(eFilterObjectUpdateSource.Code);
            }
        }

        public bool ShowDriverRatingSelections
        {
            get { return _showDriverRatingSelections; }
            set
            {
                if (_showDriverRatingSelections.Equals(value))
                    return;
                _showDriverRatingSelections = value;
                FilterTreeStructureChanged?.Invoke(this, new EventArgs());
                RaiseFilterChanged(eFilterObjectUpdateSource.Code);
            }
        }

        /// <summary>
        /// Rating switches start with all four ratings shown; IsDriverCategorisationSelected reads
        /// them.
        /// </summary>
        public bool ShowPlatinum { get; set; } = true;
        public bool ShowGold { get; set; } = true;
        public bool ShowSilver { get; set; } = true;
        public bool ShowBronze { get; set; } = true;
        /// <summary>
        /// Category ids whose class leader passes ShouldCarBeShown even when the category itself is
        /// not selected.
        /// </summary>
        public List<String> ClassesToShowLeader { get; set; } = new List<string>();
        


        public void RaiseApplyFilterToAllControls()
        {
            ApplyFilterToAllControls?.Invoke(this, new ApplyFilterToAllControlsEventArgs(GetFilterString()));
        }

        public void RaiseFilterChanged(eFilterObjectUpdateSource aFilterObjectUpdateSource)
        {
            FilterChanged?.Invoke(this, new FilterChangedEventArgs(aFilterObjectUpdateSource));
        }

        public bool IsCategorySelected(string aCategoryName)
        {
            // Exact, case-sensitive match against the selected ids.
            return ListOfCategories.Contains(aCategoryName);
        }

        public bool IsCarSelected(string aCarNumber)
        {
            return ListOfCars.Contains(aCarNumber);
        }

        public bool IsDriverSelected(string carNumber, string driverId)
        {
            return ListOfDrivers.Any(x => x.Item1 == carNumber && x.Item2 == driverId);
        }

        public bool IsDriverCategorisationSelected(string driverCategorisation)
        {
            // Any value other than the four ratings, including null or empty, passes, so drivers
            // without a rating are never hidden by these switches.
            return driverCategorisation switch
            {
                "Platinum" => ShowPlatinum,
                "Gold" => ShowGold,
                "Silver" => ShowSilver,
                "Bronze" => ShowBronze,
                _ => true,
            };
        }

        /// <summary>
        /// Determines if a car should be shown based on current filter settings
        /// </summary>
        /// <param name="aCarNumber">The car number to check</param>
        /// <returns>True if the car should be shown, false otherwise</returns>
        public bool ShouldCarBeShown(string aCarNumber, bool isClassLeader = false)
        {
            // 1. Check if the car is directly selected
            if (IsCarSelected(aCarNumber))
            {
                return true;
            }

            // 2. Check if the car belongs to a selected category,
            //    or is a class leader of a category whose leader is shown
            foreach (var category in CurrentSessionCategories)
            {
                // Example: car 7 listed in GT3, GT3 not selected, isClassLeader true and GT3 in
                // ClassesToShowLeader gives true; the same car with isClassLeader false gives
                // false. A car no message has placed in a category can pass only through
                // ListOfCars.
                if (category.Cars.Find(x => x.CarId == aCarNumber) != null)
                {
                    // This car is in this category
                    if (IsCategorySelected(category.CategoryID))
                    {
                        return true;
                    }
                    else if (isClassLeader)
                    {
                        // If the category is a class leader category, check if it's in the list of classes to show leader
                        if (ClassesToShowLeader.Contains(category.CategoryID))
                        {
                            return true;
                        }
                    }
                }
            }

            // If we get here, the car is not selected directly and not in any selected category
            return false;
        }

        // function to test if we have already seen this category crate, or if this is a new category
        public bool IsCategoryKnown(string aCategoryName)
        {
            // Known means seen at least once by this filter, or loaded or merged from another,
            // whether or not it is still selected.
            return _listOfKnownCategories.Contains(aCategoryName);
        }

        // Return the name of the filter as the string representation
        public override string ToString()
        {
            // No constructor or LoadXML sets FilterName, so this returns null until a name is
            // assigned.
            return FilterName;
        }

        public IProjectObject Clone()
        {
            // Clone the lists
            List<string> clonedListOfCars = new List<string>(ListOfCars);
            List<string> clonedListOfCategories = new List<string>(ListOfCategories);
            List<string> clonedListOfKnownCategories = new List<string>(_listOfKnownCategories);
            // A new list holding the same FilterObjectCategory objects, so both filters share the
            // car and driver lists inside them.
            List<FilterObjectCategory> clonedSessionCategories = new List<FilterObjectCategory>(CurrentSessionCategories);

            // ToList gives a fresh list and the tuples are values, so editing one filter's drivers
            // leaves the other's alone. The clone gets its own timer, a new ControlID and no event
            // subscribers, and its driver name and rating display switches start false because
            // they are not passed across.
            return new FilterObject(ListOfDrivers.ToList(), clonedListOfCars, clonedListOfCategories,
                                    ShowClassLeaders, clonedListOfKnownCategories, clonedSessionCategories)
            {
                ShowPlatinum = this.ShowPlatinum,
                ShowGold = this.ShowGold,
                ShowSilver = this.ShowSilver,
                ShowBronze = this.ShowBronze,
                ShowInCar = this.ShowInCar,
                FilterName = this.FilterName,
                ClassesToShowLeader = new List<string>(this.ClassesToShowLeader)
            };
        }

        #endregion
        #region private/internal

        //private fields
        private List<string> _listOfKnownCategories;
        

        //public properties

        public List<FilterObjectCategory> CurrentSessionCategories = new List<FilterObjectCategory>();
        
        /// <summary>
        /// Returns the live list, not a copy, so callers such as ApplyFilterProjectObjectToControl
        /// add to it directly.
        /// </summary>
        public List<String> ListOfKnownCategories { get { return _listOfKnownCategories; } }
                
        #endregion

        #region IProjectObject Implementation
        // Define a strongly typed identifier for project tracking
        public Guid InMemoryID { get; set; }

        // Method to load project data from XML
        public void LoadXML(XmlNode anElem)
        {
            // Reset the current data
            ListOfDrivers.Clear();
            ListOfCars.Clear();
            ListOfCategories.Clear();
            _listOfKnownCategories.Clear();
            ClassesToShowLeader.Clear();

            // Only the lists are cleared above; a switch element that is absent keeps its current
            // value, CurrentSessionCategories and FilterName are untouched, and unrecognised
            // element names are ignored.
            for (int i = 0; i <= anElem.ChildNodes.Count - 1; i++)
            {
                switch (anElem.ChildNodes[i].Name)
                {
                    case "ListOfDrivers":
                        {
                            var driversNode = anElem.ChildNodes[i];
                            // Child order inside Driver does not matter, since each value is taken
                            // by element name.
                            for (int j = 0; j <= driversNode.ChildNodes.Count - 1; j++)
                            {
                                if (driversNode.ChildNodes[j].Name == "Driver")
                                {
                                    var aDriver = driversNode.ChildNodes[j];
                                    var driverId = string.Empty;
                                    var carId = string.Empty;
                                    for (int k = 0; k <= aDriver.ChildNodes.Count - 1; k++)
                                    {
                                        switch (aDriver.ChildNodes[k].Name)
                                        {
                                            case "DriverId":
                                                driverId = aDriver.ChildNodes[k].InnerText;
                                                break;
                                            case "CarId":
                                                carId = aDriver.ChildNodes[k].InnerText;
                                                break;
                                        }
                                    }
                                    // A Driver entry missing either id is dropped rather than
                                    // stored half filled; the tuple is built car first to match
                                    // IsDriverSelected.
                                    if (!(string.IsNullOrEmpty(carId) || string.IsNullOrEmpty(driverId)))
                                        ListOfDrivers.Add((carId, driverId));
                                }
                            }
                            break;
                        }
                    case "ListOfCars":
                        {
                            var carsNode = anElem.ChildNodes[i];
                            for (int j = 0; j <= carsNode.ChildNodes.Count - 1; j++)
                            {
                                if (carsNode.ChildNodes[j].Name == "Car")
                                    ListOfCars.Add(carsNode.ChildNodes[j].InnerText);
                            }

                            break;
                        }
                    case "ListOfCategories":
                        {
                            var categoriesNode = anElem.ChildNodes[i];
                            for (int j = 0; j <= categoriesNode.ChildNodes.Count - 1; j++)
                            {
                                if (categoriesNode.ChildNodes[j].Name == "Category")
                                    ListOfCategories.Add(categoriesNode.ChildNodes[j].InnerText);
                            }

                            break;
                        }
                    case "ListOfKnownCategories":
                        {
                            var knownCategoriesNode = anElem.ChildNodes[i];
                            for (int j = 0; j <= knownCategoriesNode.ChildNodes.Count - 1; j++)
                            {
                                if (knownCategoriesNode.ChildNodes[j].Name == "Category")
                                    _listOfKnownCategories.Add(knownCategoriesNode.ChildNodes[j].InnerText);
                            }

                            break;
                        }
                    case "ShowClassLeaders":
                        {
                            // Convert.ToBoolean accepts True or False in any case, which is what
                            // SaveXML writes; other text throws FormatException and stops the load
                            // partway, leaving the elements read so far applied.
                            this.ShowClassLeaders = Convert.ToBoolean(anElem.ChildNodes[i].InnerText);
                            break;
                        }
                    case "ShowPlatinum":
                        {
                            this.ShowPlatinum = Convert.ToBoolean(anElem.ChildNodes[i].InnerText);
                            break;
                        }
                    case "ShowGold":
                        {
                            this.ShowGold = Convert.ToBoolean(anElem.ChildNodes[i].InnerText);
                            break;
                        }
                    case "ShowSilver":
                        {
                            this.ShowSilver = Convert.ToBoolean(anElem.ChildNodes[i].InnerText);
                            break;
                        }
                    case "ShowBronze":
                        {
                            this.ShowBronze = Convert.ToBoolean(anElem.ChildNodes[i].InnerText);
                            break;
                        }
                    case "ShowInCar":
                        {
                            this.ShowInCar = Convert.ToBoolean(anElem.ChildNodes[i].InnerText);
                            break;
                        }
                    case "ListOfClassesToShowLeader":
                        {
                            var classesNode = anElem.ChildNodes[i];
                            for (int j = 0; j < classesNode.ChildNodes.Count; j++)
                            {
                                if (classesNode.ChildNodes[j].Name == "Class")
                                    ClassesToShowLeader.Add(classesNode.ChildNodes[j].InnerText);
                            }

                            break;
                        }
                }
            }
        }

        // Method to load project data from XML
        public bool Load(string filePath)
        {
            var xmlDoc = new XmlDocument();
             // Exceptions for a missing or malformed file propagate to the caller; true is
             // returned only after a complete load.
             xmlDoc.Load(filePath);
            
            // Only a root element named Filter is used, matching what Save writes.
            var seriesNode = xmlDoc.SelectSingleNode("Filter");

            LoadXML(seriesNode);

            return true;
        }

        // Method to load filter data from an XML string
        public void LoadFromString(string xmlString)
        {
            try
            {
                // Create an XmlDocument and load it from the string
                XmlDocument xmlDoc = new XmlDocument();
                
                // Use LoadXml to parse the XML string directly
                xmlDoc.LoadXml(xmlString);

                // Get the filter node
                XmlNode filterNode = xmlDoc.SelectSingleNode(("Filter"));

                // Load the filter data from the node
                LoadXML(filterNode);
                // Raised on this path but not by Load or LoadXML, so filters applied from a string
                // notify listeners with the GlobalFilter source.
                RaiseFilterChanged(eFilterObjectUpdateSource.GlobalFilter);
            }
            finally
            {
            }
        }

        public string GetFilterString()
        {
            // Create a new XML document
            var doc = new XmlDocument();
            var rootNode = doc.CreateElement("Filter");
            doc.AppendChild(rootNode);

            // Add the filter data as child nodes
            SaveXML(rootNode);

            // Return all filter data
            return doc.OuterXml; //Note: we dont make readable as the received end also wont be readable
        }

        // Implement IProjectObject's Name property by delegating to FilterName
        public string FilterName { get; set; } 
        /// <summary>
        /// Explicit implementation so project code that renames the object changes FilterName,
        /// which ToString shows.
        /// </summary>
        string IProjectObject.Name { get => FilterName; set => FilterName = value; }

        // Method to save project data to XML
        public void SaveXML(XmlElement anElem)
        {
            // Every new element must come from the document that owns anElem, so it is fetched
            // once here.
            var doc = anElem.OwnerDocument;
            XmlElement aList = null;
            XmlElement anEntry = null;
            XmlElement e = null;
            // Empty lists write no element; LoadXML then leaves that list empty after its reset,
            // so the round trip matches.
            if (ListOfDrivers.Count > 0)
            {
                aList = doc.CreateElement("ListOfDrivers");

                for (int i = 0; i <= ListOfDrivers.Count - 1; i++)
                {
                    anEntry = doc.CreateElement("Driver");

                    e = doc.CreateElement("DriverId");
                    // DriverId is written before CarId, but LoadXML reads both by name, so the
                    // order is free.
                    e.InnerText = ListOfDrivers[i].Item2;
                    anEntry.AppendChild(e);

                    e = doc.CreateElement("CarId");
                    e.InnerText = ListOfDrivers[i].Item1;
                    anEntry.AppendChild(e);

                    aList.AppendChild(anEntry);
                }

                anElem.AppendChild(aList);
            }

            if (ListOfCars.Count > 0)
            {
                aList = doc.CreateElement("ListOfCars");

                for (int i = 0; i <= ListOfCars.Count - 1; i++)
                {
                    anEntry = doc.CreateElement("Car");
                    anEntry.InnerText = ListOfCars[i];

                    aList.AppendChild(anEntry);
                }

                anElem.AppendChild(aList);
            }

            if (ListOfCategories.Count > 0)
            {
                aList = doc.CreateElement("ListOfCategories");

                for (int i = 0; i <= ListOfCategories.Count - 1; i++)
                {
                    anEntry = doc.CreateElement("Category");
                    anEntry.InnerText = ListOfCategories[i];

                    aList.AppendChild(anEntry);
                }

                anElem.AppendChild(aList);
            }

            if (_listOfKnownCategories.Count > 0)
            {
                // Uses the same Category child name as ListOfCategories; only the parent element
                // name tells the two lists apart when loading.
                aList = doc.CreateElement("ListOfKnownCategories");

                for (int i = 0; i <= _listOfKnownCategories.Count - 1; i++)
                {
                    anEntry = doc.CreateElement("Category");
                    anEntry.InnerText = _listOfKnownCategories[i];

                    aList.AppendChild(anEntry);
                }

                anElem.AppendChild(aList);
            }

            // Save simple values
            aList = doc.CreateElement("ShowClassLeaders");
            // bool.ToString gives True or False, the form Convert.ToBoolean reads back; these
            // switches are always written, unlike the lists.
            aList.InnerText = ShowClassLeaders.ToString();
            anElem.AppendChild(aList);

            aList = doc.CreateElement("ShowPlatinum");
            aList.InnerText = ShowPlatinum.ToString();
            anElem.AppendChild(aList);

            aList = doc.CreateElement("ShowGold");
            aList.InnerText = ShowGold.ToString();
            anElem.AppendChild(aList);

            aList = doc.CreateElement("ShowSilver");
            aList.InnerText = ShowSilver.ToString();
            anElem.AppendChild(aList);

            aList = doc.CreateElement("ShowBronze");
            aList.InnerText = ShowBronze.ToString();
            anElem.AppendChild(aList);

            aList = doc.CreateElement("ShowInCar");
            aList.InnerText = ShowInCar.ToString();
            anElem.AppendChild(aList);

            // Save classes to show leader
            if (ClassesToShowLeader.Count > 0)
            {
                aList = doc.CreateElement("ListOfClassesToShowLeader");
                for (int i = 0; i < ClassesToShowLeader.Count; i++)
                {
                    anEntry = doc.CreateElement("Class");
                    anEntry.InnerText = ClassesToShowLeader[i];
                    aList.AppendChild(anEntry);
                }
                anElem.AppendChild(aList);
            }
        }

        // Method to save project data to XML
        public void Save(string filePath)
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            // Indented output for files, unlike GetFilterString; Close at the end flushes the
            // document to the file.
            XmlWriter writer = XmlWriter.Create(filePath, settings);
            var _doc = new XmlDocument();

            // Create the root node for the filter
            var rootNode = _doc.CreateElement("Filter");
            _doc.AppendChild(rootNode);

            // Save the filter data
            SaveXML(rootNode);

            _doc.WriteTo(writer);
            writer.Close();
        }


        // Property to track if modifications were made since project was opened
        public bool UpdatedSinceOpen { get => true; set { } }

        // Event for adding objects to the project
        public event System.EventHandler<AddObjectToProjectEventArgs> AddObjectToProject;

        public bool KeepOpen => false;

        /// <summary>
        /// Raised at once by the driver display setters, and through the throttle timer when the
        /// session tree gains a category, a car or a shown driver.
        /// </summary>
        public event System.EventHandler FilterTreeStructureChanged;

        // The rest of IProjectObject: a filter is stored as a "Filter" element under the given
        // parent, as Load and GetFilterString read and write it.
        public event ObjectNameChangedEventHandler ObjectNameChanged;
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        public bool IsAddedToProject { get; set; }
        public bool CanBeSavedInLayout => false;
        public bool RenameAllowed => true;
        public string WorksheetName { get => FilterName; set => FilterName = value; }
        public Icon WorksheetIcon => null;
        public void LoadFromXML(XmlElement parentXMLElement) => LoadXML(parentXMLElement.SelectSingleNode("Filter"));
        public void SaveToXML(XmlElement parentXMLElement) => SaveXML((XmlElement)parentXMLElement.AppendChild(parentXMLElement.OwnerDocument.CreateElement("Filter")));
        public IProjectObject GetWorksheetProjectControl() => this;
        public DevComponents.DotNetBar.RibbonBar[] GetRibbonBar() => new DevComponents.DotNetBar.RibbonBar[0];
        public void RaiseAddObjectToProjectEvent() => AddObjectToProject?.Invoke(this, new AddObjectToProjectEventArgs(this, FilterName));
        public bool CloseWorksheet() => true;
        #endregion


        #region IUIUpdateControl Implementation

        /// <summary>
        /// Reports that this control runs in the UI thread; the handlers below start a
        /// System.Windows.Forms.Timer, whose Tick is raised through the UI message loop.
        /// </summary>
        public bool RunsInUIThread
        {
            get => true;
        }

        /// <summary>
        /// Fixed per instance at construction, so a clone gets a different id.
        /// </summary>
        private Guid _controlID = Guid.NewGuid();

        public Guid ControlID
        {
            get => _controlID;
        }

        public bool UseBulkInitialization => false;

        public bool RequiresPaint => false;

        public bool ReinitializationFlag { get; set; }

        public void RaiseAddFilterToProject()
        {
            AddFilterToProject?.Invoke(this, new AddFilterToProjectEventArgs(this));
        }

        // Throttling fields and constants for performance optimization
        private bool _pendingStructureUpdate;
        /// <summary>
        /// Each flag records a notification owed at the next tick; both can be pending together and
        /// each is sent once.
        /// </summary>
        private bool _pendingFilterUpdate;
        private System.Windows.Forms.Timer _throttleTimer;
        private DateTime _lastThrottleStart = DateTime.MinValue;
        /// <summary>
        /// Interval of the single timer: the first throttled call starts it, and later calls within
        /// the window only set flags.
        /// </summary>
        private const int FILTER_UPDATE_THROTTLE_MS = 200;

        /// <summary>
        /// Initializes throttle timers for performance optimization
        /// </summary>
        private void InitializeThrottleTimers()
        {
            // A WinForms timer, so the tick and the events it raises run on the UI thread.
            _throttleTimer = new System.Windows.Forms.Timer();
            _throttleTimer.Interval = FILTER_UPDATE_THROTTLE_MS;
            _throttleTimer.Tick += ThrottleTimer_Tick;
        }

        /// <summary>
        /// Timer tick event handler for throttled filter updates
        /// </summary>
        private void ThrottleTimer_Tick(object sender, EventArgs e)
        {
            // Stopped first so the next throttled call after this tick opens a fresh 200 ms
            // window. Example: 40 car messages within 200 ms yield one FilterTreeStructureChanged
            // and one FilterChanged here.
            _throttleTimer.Stop();
            
            if (_pendingStructureUpdate)
            {
                _pendingStructureUpdate = false;
                // The structure event is raised before the filter change, so listeners have the
                // new tree before they apply the filter.
                FilterTreeStructureChanged?.Invoke(this, new EventArgs());
            }
            
            if (_pendingFilterUpdate)
            {
                _pendingFilterUpdate = false;
                RaiseFilterChanged(eFilterObjectUpdateSource.GlobalFilter);
            }
        }

        /// <summary>
        /// Performs throttled FilterTreeStructureChanged invocation for performance optimization
        /// </summary>
        private void ThrottledFilterTreeStructureChanged()
        {
            _pendingStructureUpdate = true;
            // Starting only when idle keeps the window fixed from the first request; later
            // requests do not push the tick back.
            if (!_throttleTimer.Enabled)
            {
                _lastThrottleStart = DateTime.UtcNow;
                _throttleTimer.Start();
            }
        }

        /// <summary>
        /// Performs throttled RaiseFilterChanged invocation for performance optimization
        /// </summary>
        private void ThrottledRaiseFilterChanged()
        {
            _pendingFilterUpdate = true;
            if (!_throttleTimer.Enabled)
            {
                _lastThrottleStart = DateTime.UtcNow;
                _throttleTimer.Start();
            }
        }

        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            // Dispatch uses exact type equality, so a subclass of one of these messages falls
            // through and is ignored, as is every other message type.
            if (anUpdateMessage.GetType() == typeof(CarUIUpdateMessage))
            {
                HandleCarUIUpdateMessage((CarUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage.GetType() == typeof(CategoryUIUpdateMessage))
            {
                HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)anUpdateMessage);
            }
            else if (anUpdateMessage.GetType() == typeof(DriverOptionsUIUpdateMessage))
            {
                HandleDriverOptionsUIUpdateMessage((DriverOptionsUIUpdateMessage)anUpdateMessage);              
            }
            else if (anUpdateMessage.GetType() == typeof(ResetUIUpdateMessage))
            {
                // A reset drops the session tree only; selections and known categories stay, so a
                // category seen before is not auto-selected again when it returns, and no events
                // are raised here.
                CurrentSessionCategories.Clear();
            }            
        }

        /// <summary>
        /// A category id already in the tree does nothing and raises nothing.
        /// </summary>
        private void HandleCategoryUIUpdateMessage(CategoryUIUpdateMessage aMessage)
        {
            // Only add the category if it doesnt already exist
            if (CurrentSessionCategories.Find(x => x.CategoryID == aMessage.ItemID) == null)
            {
                // Add to categories list
                CurrentSessionCategories.Add(new FilterObjectCategory(aMessage.ItemID));

                //auto-select unknown categories so they appear with a checkbox
                AutoSelectUnknownCategory(aMessage.ItemID);

                // Throttled structure change notification for performance optimization
                ThrottledFilterTreeStructureChanged();
                ThrottledRaiseFilterChanged();
            }
        }

        private void AutoSelectUnknownCategory(string aCategoryID)
        {
            // Once a category id is known it is never auto-selected again, so a deselection
            // survives later sightings. Example: GT3 arrives, becomes known and selected; the user
            // clears it; after a reset GT3 arrives again and stays cleared.
            if (IsCategoryKnown(aCategoryID)) return;
            
            _listOfKnownCategories.Add(aCategoryID);

            // Avoids a duplicate when the category was already selected, for example from a loaded
            // filter whose known list lacked it.
            if (!ListOfCategories.Contains(aCategoryID))
            {
                ListOfCategories.Add(aCategoryID);
            }
        }

        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
        {
            //Fix for index out of range exception in race_control_screen at runtime when removing old sessions
            if (aMessage.CategoryString == "%^&*&^%")
            {
                return;
            }

            // The category is matched by its exact string; a car for an unseen category first
            // creates that category and auto-selects it if unknown.
            var theCategory = CurrentSessionCategories.Find(x => x.CategoryID == aMessage.CategoryString);
            bool categoryOrCarWasChanged = false;
            if (theCategory == null) //handle case when being sent a car in a dram where no category was received in session setup message
            {
                theCategory = new FilterObjectCategory(aMessage.CategoryString);
                CurrentSessionCategories.Add(theCategory);

                //auto-select unknown categories so they appear with a checkbox
                AutoSelectUnknownCategory(aMessage.CategoryString);
                categoryOrCarWasChanged = true;
            }

            // The car is looked for only in its reported category; if it is already there, nothing
            // changes and no events are raised.
            var theCar = theCategory.Cars.Find(x => x.CarId == aMessage.ItemID);

            if (theCar == null)
            {
                // Remove the car from all other categories before adding it to the right category
                foreach (FilterObjectCategory category in CurrentSessionCategories)
                {
                    // Skip the target category
                    if (category.CategoryID != theCategory.CategoryID)
                    {
                        // A car reported under a different category is taken out of its old one,
                        // so it moves rather than appearing twice. Example: car 12 listed in GT4
                        // then reported in GT3 ends up only in GT3, with a new, empty driver list.
                        var existingCar = category.Cars.Find(x => x.CarId == aMessage.ItemID);
                        if (existingCar != null)
                        {
                            category.Cars.Remove(existingCar);
                        }
                    }
                }

                theCar = new FilterObjectCar(aMessage.ItemID);
                theCategory.Cars.Add(theCar);

                // Throttled structure change notification for performance optimization
                ThrottledFilterTreeStructureChanged();
                categoryOrCarWasChanged = true;
                
            }

            // A newly created category has no cars, so that path always reaches the car branch too
            // and queues the structure update as well.
            if (categoryOrCarWasChanged)
            {
                ThrottledRaiseFilterChanged();
            }
        }

        private FilterObjectCar GetCar(string carId)
        {
            // Returns the first match in category order, or null if no message has placed this car
            // yet.
            foreach (FilterObjectCategory category in CurrentSessionCategories)
            {
                var car = category.Cars.FirstOrDefault(x => x.CarId == carId);
                if(car != null) return car;
            }
            return null;
        }

        private void HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage message)
        {
            var theCar = GetCar(message.ItemID);
            // A driver message for a car not yet in the tree is dropped, so a car's message must
            // arrive before its drivers' for them to be kept.
            if (theCar == null) return;
            // A driver id already listed for this car is ignored, with no events.
            if (theCar.Drivers.Any(x => x.DriverId == message.DriverID)) return;
            var driver = new FilterObjectDriver(message.DriverID);
            theCar.Drivers.Add(driver);

            // The driver is stored either way; notifications go out only when driver names or
            // ratings are shown in the tree.
            if (ShowDriverNameSelections || ShowDriverRatingSelections)
            {
                // Use throttled invocations for improved performance during driver message bursts
                ThrottledFilterTreeStructureChanged();
                ThrottledRaiseFilterChanged();
            }
        }

        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }

        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
        }

        public DatabaseRequest[] GetDatabaseRequests()
        {
            return null;
        }

        #endregion

        #region IProjectObject Implementation

        public void ApplyFilterProjectObjectToControl(FilterObject aFilterObject)
        {
            // Copies selected drivers, cars, categories and ShowClassLeaders from the other
            // filter; rating switches, ClassesToShowLeader, the name and the session tree stay as
            // they were.
            this.ListOfDrivers.Clear();
            this.ListOfCars.Clear();
            this.ListOfCategories.Clear();
            this.ShowClassLeaders = aFilterObject.ShowClassLeaders;
            this.ListOfDrivers.AddRange(aFilterObject.ListOfDrivers);
            this.ListOfCars.AddRange(aFilterObject.ListOfCars);
            this.ListOfCategories.AddRange(aFilterObject.ListOfCategories);
            // Known categories are merged without duplicates rather than replaced, so categories
            // this filter has already seen stay known.
            foreach (string aKnownCategory in aFilterObject.ListOfKnownCategories)
            {
                if (!ListOfKnownCategories.Contains(aKnownCategory))
                {
                    ListOfKnownCategories.Add(aKnownCategory);
                }
            }
            // Raised once, with Code as the source, after all lists are updated.
            RaiseFilterChanged(eFilterObjectUpdateSource.Code);
        }

        #endregion

        #region IUIUpdateControl Implementation Required Stubs for IUIUpdateControl

        public List<IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            return null;
        }

        #endregion

        /// <summary>
        /// Returns a list of all unique car IDs that are selected either directly or through a selected category/class.
        /// </summary>
        public List<string> GetAllSelectedCars()
        {
            List<string> selectedCars = new List<string>();

            // Add directly selected cars
            selectedCars.AddRange(ListOfCars);

            // Add cars from selected categories/classes
            foreach (string categoryName in ListOfCategories)
            {
                // A selected category absent from this session adds nothing, and class-leader
                // rules are not applied. Example: ListOfCars [5] and GT3 selected with cars 5 and
                // 7 gives [5, 7], since Distinct keeps first-seen order.
                var category = CurrentSessionCategories.FirstOrDefault(x => x.CategoryID == categoryName);
                if (category != null)
                {
                    selectedCars.AddRange(category.Cars.Select(x => x.CarId));
                }
            }

            // Remove duplicates
            return selectedCars.Distinct().ToList();
        }

        /// <summary>
        /// Disposes the FilterObject and cleans up resources including throttle timers
        /// </summary>
        public void Dispose()
        {
            // Stopped before disposing so no tick fires afterwards; any notifications still
            // pending are then never raised.
            _throttleTimer?.Stop();
            _throttleTimer?.Dispose();
        }
    }
}
