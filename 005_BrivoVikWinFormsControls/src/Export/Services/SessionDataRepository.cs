/*
 * Holds session data for export in memory: cars, categories, laps, stints and flag segments. Each
 * is created on first request through a GetOrCreate method, and the same instance is returned
 * afterwards. Laps are stored twice, in a flat map keyed by car ID and lap number and in the
 * owning car's Laps keyed by lap number, and creating a lap or driver also creates its car when
 * needed. The getters for all cars, categories and flags return new collections holding the same
 * objects, so later additions or removals in the repository don't change a collection already
 * returned, but edits to an entry are shared. ClearAllData drops everything and installs a fresh
 * best-overall record, while the X-best settings are kept.
 */
using BrivoVik.WinFormsControls.Export.Interfaces;

namespace BrivoVik.WinFormsControls.Export.Services;

public class SessionDataRepository : ISessionDataRepository
{
    private readonly Dictionary<string, CarData> _carData = new Dictionary<string, CarData>();
    private readonly Dictionary<string, CategoryData> _categoryData = new Dictionary<string, CategoryData>();
    /// <summary>
    /// Keyed by CreateLapKey; for example, car "12" lap 5 gives the key "12-5".
    /// </summary>
    private readonly Dictionary<string, LapData> _lapData = new Dictionary<string, LapData>();
    /// <summary>
    /// Stints are kept only here; GetOrCreateStint does not attach them to any car.
    /// </summary>
    private readonly Dictionary<Guid, StintData> _stintData = new Dictionary<Guid, StintData>();
    private readonly List<FlagSegmentData> _flagSegments = new List<FlagSegmentData>();
    /// <summary>
    /// Starts non-null, and UpdateBestOverallData rejects null, so GetBestOverallData never returns
    /// null.
    /// </summary>
    private BestOverallData _bestOverallData = new BestOverallData();
    /// <summary>
    /// Defaults for the X-best count and X-percent settings, 10 each, replaced only by
    /// SetXBestConfig.
    /// </summary>
    private int _xBestCount = 10;
    private int _xPercentPercentage = 10;

    /// <summary>
    /// A null or empty ID reports false here, while GetOrCreateCar throws for the same input.
    /// </summary>
    public bool CarExists(string carId)
    {
        if (string.IsNullOrEmpty(carId))
        {
            return false;
        }

        return _carData.ContainsKey(carId);
    }

    public CarData GetOrCreateCar(string carId)
    {
        if (string.IsNullOrEmpty(carId))
        {
            throw new ArgumentException("Car ID cannot be null or empty", nameof(carId));
        }

        if (!_carData.ContainsKey(carId))
        {
            // A new car's Number starts out equal to its ID.
            _carData[carId] = new CarData { CarId = carId, Number = carId };
        }

        return _carData[carId];
    }

    public CarData GetCar(string carId)
    {
        if (string.IsNullOrEmpty(carId))
        {
            return null;
        }

        return _carData.TryGetValue(carId, out var car) ? car : null;
    }

    public IReadOnlyDictionary<string, CarData> GetAllCars()
    {
        // Builds a new dictionary with the same entries, so the CarData objects are shared with
        // the repository but the key set is not.
        return new Dictionary<string, CarData>(_carData);
    }

    public bool DriverExists(string carId, string driverName)
    {
        if (string.IsNullOrEmpty(carId) || string.IsNullOrEmpty(driverName))
        {
            return false;
        }

        // Drivers are keyed by name, so two drivers with the same name in one car share a single
        // entry.
        return _carData.ContainsKey(carId) && _carData[carId].Drivers.ContainsKey(driverName);
    }

    public DriverData GetOrCreateDriver(string carId, string driverName)
    {
        if (string.IsNullOrEmpty(carId))
        {
            throw new ArgumentException("Car ID cannot be null or empty", nameof(carId));
        }

        if (string.IsNullOrEmpty(driverName))
        {
            throw new ArgumentException("Driver name cannot be null or empty", nameof(driverName));
        }

        // Creating a driver for a car that has not been seen yet creates that car first.
        var car = GetOrCreateCar(carId);
        if (!car.Drivers.ContainsKey(driverName))
        {
            car.Drivers[driverName] = new DriverData { DriverId = driverName, DriverName = driverName };
        }

        return car.Drivers[driverName];
    }

    public bool LapExists(string carId, int lapNumber)
    {
        // Lap 0 is accepted; only negative lap numbers are rejected.
        if (string.IsNullOrEmpty(carId) || lapNumber < 0)
        {
            return false;
        }

        string lapKey = CreateLapKey(carId, lapNumber);
        return _lapData.ContainsKey(lapKey);
    }

    public LapData GetOrCreateLap(string carId, int lapNumber)
    {
        if (string.IsNullOrEmpty(carId))
        {
            throw new ArgumentException("Car ID cannot be null or empty", nameof(carId));
        }

        if (lapNumber < 0)
        {
            throw new ArgumentException("Lap number cannot be negative", nameof(lapNumber));
        }

        string lapKey = CreateLapKey(carId, lapNumber);
        
        // A lap already in the flat map is returned as is without touching the car. A new lap is
        // put into both maps as the same LapData instance, so changes made through either one are
        // seen by the other.
        if (!_lapData.ContainsKey(lapKey))
        {
            var lapData = new LapData { CarId = carId, LapNumber = lapNumber };
            _lapData[lapKey] = lapData;
            
            // Also add to car's laps for easier relationship management
            var car = GetOrCreateCar(carId);
            car.Laps[lapNumber] = lapData;
        }

        return _lapData[lapKey];
    }

    public LapData GetLap(string carId, int lapNumber)
    {
        if (string.IsNullOrEmpty(carId) || lapNumber < 0)
        {
            return null;
        }

        string lapKey = CreateLapKey(carId, lapNumber);
        return _lapData.TryGetValue(lapKey, out var lap) ? lap : null;
    }

    public bool StintExists(Guid stintId)
    {
        return _stintData.ContainsKey(stintId);
    }

    /// <summary>
    /// Unlike the string-keyed GetOrCreate methods, this one accepts any Guid, including
    /// Guid.Empty.
    /// </summary>
    public StintData GetOrCreateStint(Guid stintId)
    {
        if (!_stintData.ContainsKey(stintId))
        {
            _stintData[stintId] = new StintData { StintId = stintId };
        }

        return _stintData[stintId];
    }

    public StintData GetStint(Guid stintId)
    {
        return _stintData.TryGetValue(stintId, out var stint) ? stint : null;
    }

    public bool CategoryExists(string categoryId)
    {
        if (string.IsNullOrEmpty(categoryId))
        {
            return false;
        }

        return _categoryData.ContainsKey(categoryId);
    }

    public CategoryData GetOrCreateCategory(string categoryId)
    {
        if (string.IsNullOrEmpty(categoryId))
        {
            throw new ArgumentException("Category ID cannot be null or empty", nameof(categoryId));
        }

        if (!_categoryData.ContainsKey(categoryId))
        {
            _categoryData[categoryId] = new CategoryData { CategoryId = categoryId, CategoryName = categoryId };
        }

        return _categoryData[categoryId];
    }

    public CategoryData GetCategory(string categoryId)
    {
        if (string.IsNullOrEmpty(categoryId))
        {
            return null;
        }

        return _categoryData.TryGetValue(categoryId, out var category) ? category : null;
    }

    public IReadOnlyDictionary<string, CategoryData> GetAllCategories()
    {
        return new Dictionary<string, CategoryData>(_categoryData);
    }

    public bool FlagSegmentExists(Guid flagSegmentId)
    {
        // Segment IDs are stored as the Guid's default string form, so a lookup is a linear scan
        // comparing strings across the list.
        return _flagSegments.Any(flag => flag.Id == flagSegmentId.ToString());
    }

    public FlagSegmentData GetOrCreateFlagSegment(Guid flagSegmentId)
    {
        var existingFlag = _flagSegments.FirstOrDefault(flag => flag.Id == flagSegmentId.ToString());
        if (existingFlag != null)
        {
            return existingFlag;
        }

        var newFlag = new FlagSegmentData { Id = flagSegmentId.ToString() };
        // The list keeps insertion order, and GetAllFlagSegments returns segments in that order.
        _flagSegments.Add(newFlag);
        return newFlag;
    }

    public IReadOnlyList<FlagSegmentData> GetAllFlagSegments()
    {
        return new List<FlagSegmentData>(_flagSegments);
    }

    public BestOverallData GetBestOverallData()
    {
        return _bestOverallData;
    }

    public void UpdateBestOverallData(BestOverallData data)
    {
        if (data == null)
        {
            throw new ArgumentNullException(nameof(data));
        }

        _bestOverallData = data;
    }

    // Statistics methods
    public int GetCarCount() => _carData.Count;
    /// <summary>
    /// Both counts come from each car's own collections, so a stint held only in _stintData is not
    /// counted.
    /// </summary>
    public int GetTotalLapCount() => _carData.Values.Sum(c => c.Laps.Count);
    public int GetTotalStintCount() => _carData.Values.Sum(c => c.Stints.Count);
    public int GetFlagSegmentCount() => _flagSegments.Count;

    // Configuration methods
    public int GetXBestCount() => _xBestCount;
    public int GetXPercentPercentage() => _xPercentPercentage;
    /// <summary>
    /// Both values are stored as given, with no range check.
    /// </summary>
    public void SetXBestConfig(int xBestCount, int xPercentPercentage)
    {
        _xBestCount = xBestCount;
        _xPercentPercentage = xPercentPercentage;
    }

    // Additional utility methods
    public void ClearAllData()
    {
        // Clearing _carData also drops each car's Laps, Drivers and Stints along with the car.
        _carData.Clear();
        _categoryData.Clear();
        _lapData.Clear();
        _stintData.Clear();
        _flagSegments.Clear();
        _bestOverallData = new BestOverallData();
    }

    public void Reset()
    {
        ClearAllData();
    }

    /// <summary>
    /// Joins the car ID and lap number with a hyphen; for example, car "7" and lap 12 give "7-12".
    /// </summary>
    private static string CreateLapKey(string carId, int lapNumber) => $"{carId}-{lapNumber}";
}
