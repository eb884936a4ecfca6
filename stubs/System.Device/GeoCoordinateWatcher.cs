// Stand-in for System.Device.Location (a location device), which Mono does not have. The position
// comes from the environment variable GEO_POSITION, as
// "latitude,longitude[,altitude[,horizontalAccuracy[,verticalAccuracy[,course[,speed]]]]]" in
// invariant culture; fields left out are NaN, and the position is unknown while it is unset.
using System.Globalization;

namespace System.Device.Location
{
    public class GeoCoordinate
    {
        public double Latitude { get; set; } = double.NaN;
        public double Longitude { get; set; } = double.NaN;
        public double Altitude { get; set; } = double.NaN;
        public double HorizontalAccuracy { get; set; } = double.NaN;
        public double VerticalAccuracy { get; set; } = double.NaN;
        public double Course { get; set; } = double.NaN;
        public double Speed { get; set; } = double.NaN;

        public bool IsUnknown
        {
            get { return double.IsNaN(Latitude) || double.IsNaN(Longitude); }
        }
    }

    public class GeoPosition<T>
    {
        public GeoPosition(DateTimeOffset timestamp, T location)
        {
            Timestamp = timestamp;
            Location = location;
        }

        public T Location { get; private set; }
        public DateTimeOffset Timestamp { get; private set; }
    }

    public class GeoCoordinateWatcher : IDisposable
    {
        public GeoCoordinateWatcher()
        {
            Position = new GeoPosition<GeoCoordinate>(DateTimeOffset.MinValue, new GeoCoordinate());
        }

        public GeoPosition<GeoCoordinate> Position { get; private set; }

        /// <summary>
        /// Reads GEO_POSITION; true when it gives a known position.
        /// </summary>
        public bool TryStart(bool suppressPermissionPrompt, TimeSpan timeout)
        {
            string setting = Environment.GetEnvironmentVariable("GEO_POSITION");
            if (string.IsNullOrEmpty(setting))
                return false;
            double[] v = new double[7];
            string[] parts = setting.Split(',');
            for (int i = 0; i < v.Length; i++)
                v[i] = i < parts.Length ? double.Parse(parts[i], CultureInfo.InvariantCulture) : double.NaN;
            GeoCoordinate location = new GeoCoordinate
            {
                Latitude = v[0], Longitude = v[1], Altitude = v[2], HorizontalAccuracy = v[3],
                VerticalAccuracy = v[4], Course = v[5], Speed = v[6]
            };
            Position = new GeoPosition<GeoCoordinate>(DateTimeOffset.Now, location);
            return !location.IsUnknown;
        }

        /// <summary>
        /// Nothing is held open: the position is read once, in TryStart.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
