namespace BeldeVel.Core.NETStandard.GeographicLib;

/// <summary>
/// A position given by latitude and longitude (degrees, WGS84) together with its UTM easting and
/// northing in metres, in the way GeographicLib's GeoCoords gives them. A zone below 1 picks the
/// standard UTM zone of the position (with the Norway and Svalbard exceptions); 1 to 60 forces
/// that zone. Southern positions carry the 10,000 km false northing.
/// </summary>
public class GeoCoords
{
    private const double SemiMajorAxis = 6378137.0;
    private const double Flattening = 1.0 / 298.257223563;
    private const double ScaleFactor = 0.9996;
    private const double FalseEasting = 500000.0;
    private const double FalseNorthingSouth = 10000000.0;

    public GeoCoords(double latitude, double longitude, int zone = -1)
    {
        if (zone < 1)
        {
            zone = StandardZone(latitude, longitude);
        }

        double e2 = Flattening * (2 - Flattening);
        double e4 = e2 * e2;
        double e6 = e4 * e2;
        double ep2 = e2 / (1 - e2);

        double phi = latitude * Math.PI / 180.0;
        double centralMeridian = (zone - 1) * 6 - 180 + 3;
        double deltaLambda = (longitude - centralMeridian) * Math.PI / 180.0;

        double sinPhi = Math.Sin(phi);
        double cosPhi = Math.Cos(phi);
        double tanPhi = Math.Tan(phi);

        double n = SemiMajorAxis / Math.Sqrt(1 - e2 * sinPhi * sinPhi);
        double t = tanPhi * tanPhi;
        double c = ep2 * cosPhi * cosPhi;
        double a = cosPhi * deltaLambda;

        // Meridian arc from the equator to the latitude.
        double m = SemiMajorAxis * ((1 - e2 / 4 - 3 * e4 / 64 - 5 * e6 / 256) * phi
                                    - (3 * e2 / 8 + 3 * e4 / 32 + 45 * e6 / 1024) * Math.Sin(2 * phi)
                                    + (15 * e4 / 256 + 45 * e6 / 1024) * Math.Sin(4 * phi)
                                    - (35 * e6 / 3072) * Math.Sin(6 * phi));

        Easting = FalseEasting + ScaleFactor * n * (a
                                                    + (1 - t + c) * Math.Pow(a, 3) / 6
                                                    + (5 - 18 * t + t * t + 72 * c - 58 * ep2) * Math.Pow(a, 5) / 120);

        Northing = ScaleFactor * (m + n * tanPhi * (a * a / 2
                                                    + (5 - t + 9 * c + 4 * c * c) * Math.Pow(a, 4) / 24
                                                    + (61 - 58 * t + t * t + 600 * c - 330 * ep2) * Math.Pow(a, 6) / 720));
        if (latitude < 0)
        {
            Northing += FalseNorthingSouth;
        }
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
