namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Geometry on GPS positions given in decimal degrees.
/// </summary>
public static class GpsPointHelpers
{
    private const double EarthRadiusMetres = 6371000.0;

    /// <summary>
    /// Great-circle (haversine) distance in metres between two points.
    /// </summary>
    public static double GetDistanceBetweenTwoPoints(double aLatitude1, double aLongitude1, double aLatitude2, double aLongitude2)
    {
        var lat1 = aLatitude1 * Math.PI / 180.0;
        var lat2 = aLatitude2 * Math.PI / 180.0;
        var dLat = lat2 - lat1;
        var dLon = (aLongitude2 - aLongitude1) * Math.PI / 180.0;
        var a = Math.Sin(dLat / 2) * Math.Sin(dLat / 2) + Math.Cos(lat1) * Math.Cos(lat2) * Math.Sin(dLon / 2) * Math.Sin(dLon / 2);
        return 2.0 * EarthRadiusMetres * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a));
    }
}
