using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Export.Interfaces;

/// <summary>
/// Repository interface for managing session data
/// </summary>
public interface ISessionDataRepository
{
    #region Properties

    /// <summary>
    /// Checks if a car exists in the repository
    /// </summary>
    public Boolean CarExists(String carId);

    /// <summary>
    /// Gets or creates a car, returning the existing or new CarData instance
    /// </summary>
    public CarData GetOrCreateCar(String carId);

    /// <summary>
    /// Gets a car by ID without creating if it doesn't exist
    /// </summary>
    public CarData? GetCar(String carId);

    /// <summary>
    /// Gets all cars as a read-only dictionary
    /// </summary>
    public IReadOnlyDictionary<String, CarData> GetAllCars();

    /// <summary>
    /// Checks if a driver exists in a car
    /// </summary>
    public Boolean DriverExists(String carId, String driverName);

    /// <summary>
    /// Gets or creates a driver within a car, returning the existing or new DriverData instance
    /// </summary>
    public DriverData GetOrCreateDriver(String carId, String driverName);

    /// <summary>
    /// Checks if a lap exists in a car
    /// </summary>
    public Boolean LapExists(String carId, Int32 lapNumber);

    /// <summary>
    /// Gets or creates a lap, returning the existing or new LapData instance
    /// </summary>
    public LapData GetOrCreateLap(String carId, Int32 lapNumber);

    /// <summary>
    /// Gets a lap by car ID and lap number without creating if it doesn't exist
    /// </summary>
    public LapData? GetLap(String carId, Int32 lapNumber);

    /// <summary>
    /// Checks if a stint exists in the repository
    /// </summary>
    public Boolean StintExists(Guid stintId);

    /// <summary>
    /// Gets or creates a stint, returning the existing or new StintData instance
    /// </summary>
    public StintData GetOrCreateStint(Guid stintId);

    /// <summary>
    /// Gets a stint by ID without creating if it doesn't exist
    /// </summary>
    public StintData? GetStint(Guid stintId);

    /// <summary>
    /// Checks if a category exists in the repository
    /// </summary>
    public Boolean CategoryExists(String categoryId);

    /// <summary>
    /// Gets or creates a category, returning the existing or new CategoryData instance
    /// </summary>
    public CategoryData GetOrCreateCategory(String categoryId);

    /// <summary>
    /// Gets a category by ID without creating if it doesn't exist
    /// </summary>
    public CategoryData? GetCategory(String categoryId);

    /// <summary>
    /// Gets all categories as a read-only dictionary
    /// </summary>
    public IReadOnlyDictionary<String, CategoryData> GetAllCategories();

    /// <summary>
    /// Checks if a flag segment exists
    /// </summary>
    public Boolean FlagSegmentExists(Guid flagSegmentId);

    /// <summary>
    /// Gets or creates a flag segment
    /// </summary>
    public FlagSegmentData GetOrCreateFlagSegment(Guid flagSegmentId);

    /// <summary>
    /// Gets all flag segments
    /// </summary>
    public IReadOnlyList<FlagSegmentData> GetAllFlagSegments();

    /// <summary>
    /// Gets the best overall data
    /// </summary>
    public BestOverallData? GetBestOverallData();

    /// <summary>
    /// Updates the best overall data
    /// </summary>
    public void UpdateBestOverallData(BestOverallData data);

    /// <summary>
    /// Gets the total count of cars in the repository
    /// </summary>
    public Int32 GetCarCount();

    /// <summary>
    /// Gets the total count of laps in the repository
    /// </summary>
    public Int32 GetTotalLapCount();

    /// <summary>
    /// Gets the total count of stints in the repository
    /// </summary>
    public Int32 GetTotalStintCount();

    /// <summary>
    /// Gets the total count of flag segments in the repository
    /// </summary>
    public Int32 GetFlagSegmentCount();

    /// <summary>
    /// Gets the configured X-best count
    /// </summary>
    public Int32 GetXBestCount();

    /// <summary>
    /// Gets the configured X-percent percentage
    /// </summary>
    public Int32 GetXPercentPercentage();

    /// <summary>
    /// Sets the X-best configuration
    /// </summary>
    public void SetXBestConfig(Int32 xBestCount, Int32 xPercentPercentage);

    /// <summary>
    /// Clears all data from the repository
    /// </summary>
    public void ClearAllData();

    /// <summary>
    /// Resets the repository
    /// </summary>
    public void Reset();

    #endregion Properties
} 
