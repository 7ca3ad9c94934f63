using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;

namespace BeldeVel.Core.NETStandard.GeographicLib;

/// <summary>
/// A position given by latitude and longitude (degrees, WGS84) together with its UTM easting and
/// northing in metres, in the way GeographicLib's GeoCoords gives them (projected by ProjNET). A zone below 1 picks the
/// standard UTM zone of the position (with the Norway and Svalbard exceptions); 1 to 60 forces
/// that zone. Southern positions carry the 10,000 km false northing.
/// </summary>
public class GeoCoords
{
    private static readonly CoordinateTransformationFactory TransformationFactory = new CoordinateTransformationFactory();

    public GeoCoords(double latitude, double longitude, int zone = -1)
    {
        if (zone < 1)
        {
            zone = StandardZone(latitude, longitude);
        }

        // The transverse Mercator projection itself is ProjNET's.
        var utm = ProjectedCoordinateSystem.WGS84_UTM(zone, latitude >= 0);
        var transformation = TransformationFactory.CreateFromCoordinateSystems(GeographicCoordinateSystem.WGS84, utm);
        double[] eastingNorthing = transformation.MathTransform.Transform(new[] { longitude, latitude });
        Easting = eastingNorthing[0];
        Northing = eastingNorthing[1];
    }

    public double Easting { get; }

    public double Northing { get; }

    private static int StandardZone(double latitude, double longitude)
    {
        int zone = (int)Math.Floor((longitude + 180) / 6) + 1;
        if (zone > 60) zone = 60;
        if (zone < 1) zone = 1;

        // South-west Norway.
        if (latitude >= 56 && latitude < 64 && longitude >= 3 && longitude < 12) return 32;

        // Svalbard.
        if (latitude >= 72 && latitude < 84 && longitude >= 0 && longitude < 42)
        {
            if (longitude < 9) return 31;
            if (longitude < 21) return 33;
            if (longitude < 33) return 35;
            return 37;
        }

        return zone;
    }
}
