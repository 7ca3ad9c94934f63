using System.Text.Json;
using BrivoVik.Core.Definitions;

namespace BrivoVik.WinFormsControls.Export.Helpers;

/// <summary>
/// Helper class for building export data structures from repository data.
/// </summary>
public static class SessionDataBuilder
{
    /// <summary>
    /// Declared here but not read by any method in this class.
    /// </summary>
    private const double SectorTimeThreshold = 0.0;

    /// <summary>
    /// Builds car export data from the car data collection.
    /// </summary>
    /// <param name="carData">The car data to process.</param>
    /// <returns>List of car exports.</returns>
    public static List<CarExport> BuildCarExports(IReadOnlyDictionary<string, CarData> carData)
    {
        var carExports = new List<CarExport>();

        // Cars come out in dictionary enumeration order, not sorted.
        foreach (var car in carData.Values)
        {
            // Lap exports are built first, because the driver and stint builders take them as
            // input.
            var lapExports = BuildLapExports(car);
            var driverExports = BuildDriverExports(car, lapExports);
            var stintExports = BuildStintExports(car, lapExports);

            var carExport = new CarExport(
                car.CarId,
                car.Number,
                car.Team,
                car.Category,
                car.TrackLimitsCount,
                car.BestLapTime,
                car.BestRollingLapTime,
                car.BestTheoreticalLapTime,
                car.BestSectorTimes,
                car.BestSpeedTraps,
                car.BestXLapsAverage,
                car.BestXPercentLapsAverage,
                car.BestXSectorTimes,
                car.BestXPercentSectorTimes,
                car.BestXSpeedTrapSpeeds,
                car.BestXPercentSpeedTrapSpeeds,
                lapExports,
                driverExports,
                stintExports);

            carExports.Add(carExport);
        }

        return carExports;
    }

    /// <summary>
    /// Builds category export data from the category data collection.
    /// </summary>
    /// <param name="categoryData">The category data to process.</param>
    /// <returns>List of category exports.</returns>
    public static List<CategoryExport> BuildCategoryExports(IReadOnlyDictionary<string, CategoryData> categoryData)
    {
        var categoryExports = new List<CategoryExport>();

        foreach (var category in categoryData.Values)
        {
            var categoryExport = new CategoryExport(
                category.CategoryId,
                category.CategoryName,
                category.BestLapTime,
                category.BestRollingLapTime,
                category.BestTheoreticalLapTime,
                category.BestSectorTimes,
                category.BestSpeedTraps,
                category.BestLapCarId,
                category.BestLapDriverId);

            categoryExports.Add(categoryExport);
        }

        return categoryExports;
    }

    /// <summary>
    /// Builds lap export data from a car's lap data sorted by lap number.
    /// </summary>
    /// <param name="carData">The car data containing laps.</param>
    /// <returns>List of lap exports sorted by lap number.</returns>
    public static List<LapExport> BuildLapExports(CarData carData)
    {
        var lapExports = new List<LapExport>();
        
        // Sorted by lap number whatever order the laps were added in.
        foreach (var lap in carData.Laps.Values.OrderBy(l => l.LapNumber))
        {
            var lapExport = new LapExport(
                lap.LapNumber,
                lap.LapTime,
                lap.Position,
                lap.PositionInClass,
                lap.NumberOfCarsPassed,
                lap.NumberOfCarsPassedBy,
                lap.StintId.ToString(),
                lap.StintNumber,
                lap.StintLapNumber,
                lap.IsInLap,
                lap.IsOutLap,
                TrackStatusHelpers.GetTrackStatusAsString(lap.TrackStatus),
                lap.ElapsedTime,
                lap.DriverName,
                lap.TrackLimits,
                lap.DrivingTimeForCurrentDriverAtEndOfLap,
                lap.TimeOfDay,
                lap.IsTimeOfDayLocal,
                lap.LineCrossingOrder,
                lap.NumericTags,
                lap.SectorTimes,
                lap.SpeedTraps);

            lapExports.Add(lapExport);
        }

        return lapExports;
    }

    /// <summary>
    /// Builds driver export data from a car's driver data.
    /// </summary>
    /// <param name="carData">The car data containing drivers.</param>
    /// <param name="lapExports">All lap exports of the car.</param>
    /// <returns>List of driver exports.</returns>
    public static List<DriverExport> BuildDriverExports(CarData carData, List<LapExport> lapExports)
    {
        var driverExports = new List<DriverExport>();
        
        // Drivers keep dictionary order and are not sorted.
        foreach (var driver in carData.Drivers.Values)
        {
            var driverExport = new DriverExport(
                driver.DriverId,
                driver.DriverName,
                driver.DriveTime,
                driver.TrackLimitsCount,
                driver.BestLapTime,
                driver.BestRollingLapTime,
                driver.BestTheoreticalLapTime,
                driver.BestSectorTimes,
                driver.BestSpeedTraps,
                driver.BestXLapsAverage,
                driver.BestXPercentLapsAverage,
                driver.BestXSectorTimes,
                driver.BestXPercentSectorTimes,
                driver.BestXSpeedTrapSpeeds,
                driver.BestXPercentSpeedTrapSpeeds,
                driver.TotalLaps);

            driverExports.Add(driverExport);
        }

        return driverExports;
    }

    /// <summary>
    /// Builds stint export data from a car's stint data sorted by stint number.
    /// </summary>
    /// <param name="carData">The car data containing stints.</param>
    /// <param name="lapExports">All lap exports of the car.</param>
    /// <returns>List of stint exports sorted by stint number.</returns>
    public static List<StintExport> BuildStintExports(CarData carData, List<LapExport> lapExports)
    {
        var stintExports = new List<StintExport>();
        
        // Sorted by stint number, not by start time or dictionary order.
        foreach (var stint in carData.Stints.Values.OrderBy(s => s.StintNumber))
        {
            var stintExport = new StintExport(
                stint.StintId.ToString(),
                stint.StintNumber,
                stint.DriverId,
                stint.StartTime,
                stint.EndTime,
                stint.DrivingTime,
                stint.BestLapTime,
                stint.BestRollingLapTime,
                stint.BestTheoreticalLapTime,
                stint.BestSectorTimes,
                stint.BestSpeedTraps,
                stint.BestXLapsAverage,
                stint.BestXPercentLapsAverage,
                stint.BestXSectorTimes,
                stint.BestXPercentSectorTimes,
                stint.BestXSpeedTrapSpeeds,
                stint.BestXPercentSpeedTrapSpeeds,
                stint.AverageLapTime,
                stint.TotalLaps,
                stint.GreenLaps);

            stintExports.Add(stintExport);
        }

        return stintExports;
    }

    /// <summary>
    /// Creates a best overall export object from the best overall data.
    /// </summary>
    /// <param name="bestOverall">The best overall data to export.</param>
    /// <returns>Best overall export object.</returns>
    public static BestOverallExport CreateBestOverallExport(BestOverallData bestOverall)
    {
        // A null input gives a null export. The repository itself never holds null here.
        if (bestOverall == null)
        {
            return null;
        }

        return new BestOverallExport(
            bestOverall.BestLapTime,
            bestOverall.BestRollingLapTime,
            bestOverall.BestTheoreticalLapTime,
            bestOverall.BestSectorTimes,
            bestOverall.BestSpeedTraps,
            bestOverall.BestCarId,
            bestOverall.BestDriverId,
            bestOverall.BestLapNumber);
    }

    /// <summary>
    /// Creates flag segment export objects from flag segment data.
    /// </summary>
    /// <param name="flagSegments">The flag segments to export.</param>
    /// <returns>List of flag segment exports.</returns>
    public static List<FlagSegmentExport> CreateFlagSegmentExports(IReadOnlyList<FlagSegmentData> flagSegments)
    {
        // Segments keep the order in which they were first created in the repository.
        return flagSegments.Select(f => new FlagSegmentExport(
            f.Id,
            f.StartTime,
            f.EndTime,
            f.Location,
            TrackStatusHelpers.GetTrackStatusAsString(f.TrackStatus),
            f.StartLap,
            f.EndLap)).ToList();
    }
}

public partial class InvalidNullableDoubleToNullConverter : System.Text.Json.Serialization.JsonConverter<double?>
{
    /// <summary>
    /// A JSON null stays null. Any other token must be a number, or GetDouble throws.
    /// </summary>
    public override double? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType == JsonTokenType.Null)
        {
            return null;
        }
        
        return reader.GetDouble();
    }
}

public partial class InvalidDoubleToNullConverter : System.Text.Json.Serialization.JsonConverter<double>
{
    /// <summary>
    /// A non-nullable double cannot hold null, so a JSON null is read back as double.MaxValue.
    /// </summary>
    public override double Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType == JsonTokenType.Null)
        {
            return double.MaxValue;
        }
        
        // A token that is not a number makes GetDouble throw.
        return reader.GetDouble();
    }
}
