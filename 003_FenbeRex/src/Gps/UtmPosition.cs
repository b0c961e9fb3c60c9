using System;

namespace FenbeRex.Gps
{
	/// <summary>
	/// Defines the Universal Transverse Mercator (UTM) position and methods and properties for manipulation, management, and calculation methods.
	/// </summary>
	/// <remarks>UTM locations are specified by an expression of the form: "15R 385974 E 3328665 N".  This expression specified the 15-R zone of the UTM coordinate system
	/// and a Easting (x-direction) distance of 385,974 meters and a Northing (y-direction) distance of 3,328,665. Like other linear units, UTM positions can be <b>added</b>,
	/// <b>subtracted</b>, <b>multiplied</b>, and <b>divided</b> by other UTM positions.</remarks>
	public partial class UtmPosition : IFormattable
	{
		private Distance pNorthing;
		private Distance pEasting;
		private int pZoneNumber;
		private UtmZone pZoneLetter;
		private string pZone;
		private EllipsoidType pEllipsoidType;


		/// <summary>
		/// Occurs when the Northing of the UtmPosition has been changed.
		/// </summary>
		public event UtmPositionEventHandler NorthingChanged;
		/// <summary>
		/// Occurs when the Easting of the UtmPosition has been changed.
		/// </summary>
		public event UtmPositionEventHandler EastingChanged;
		/// <summary>
		/// Occurs when the Zone of the UtmPosition has been changed.
		/// </summary>
		public event UtmPositionEventHandler ZoneChanged;


		/// <summary>
		/// Converts a string to a UtmPosition.
		/// </summary>
		/// <param name="value">String containing a UtmPosition value.</param>
		/// <returns>UtmPosition</returns>
		public static explicit operator UtmPosition(string value) { return UtmPosition.Parse(value, System.Globalization.CultureInfo.CurrentCulture); }
		/// <summary>
		/// Converts a UtmPosition into a String.
		/// </summary>
		/// <param name="value">UtmPosition to convert.</param>
		/// <returns>A string containing the value of the UtmPosition.</returns>
		public static implicit operator string(UtmPosition value) { return value.ToString("g", System.Globalization.CultureInfo.CurrentCulture); }



		/// <summary>
		/// Initializes a new instance of the UtmPosition with the specified zone, easting, northing, and ellipsoid.
		/// </summary>
		/// <param name="zone">UTM zone information of the position, including zone number and letter.</param>
		/// <param name="easting">Distance in the Easting, the measurement along the x-axis of the UTM coordinate system.</param>
		/// <param name="northing">Distance in the Northing, the measurement along the y-axis of the UTM coordinate system.</param>
		/// <param name="ellipsoidType">EllipsoidType of the current UtmPosition.</param>
		public UtmPosition(string zone, Distance easting, Distance northing, EllipsoidType ellipsoidType)
			: this(zone, easting, northing)
		{
			// The chained constructor runs first, so this assignment sets the final ellipsoid
			// type.
			pEllipsoidType = ellipsoidType;
		}
		/// <summary>
		/// Initializes a new instance of the UtmPosition with the specified zone, easting, northing, and ellipsoid.
		/// </summary>
		/// <param name="zone">UTM zone information of the position, including zone number and letter.</param>
		/// <param name="easting">Distance in the Easting, the measurement along the x-axis of the UTM coordinate system.</param>
		/// <param name="northing">Distance in the Northing, the measurement along the y-axis of the UTM coordinate system.</param>
		/// <param name="ellipsoid">Ellipsoid of the current UtmPosition.</param>
		public UtmPosition(string zone, Distance easting, Distance northing, Ellipsoid ellipsoid)
			 : this(zone, easting, northing)
		{
			this.pEllipsoidType = ellipsoid.Type;
		}





		/// <summary>
		/// Gets the current UTM position of the GPS device.
		/// </summary>
		public static UtmPosition CurrentPosition { get { return Receiver.CurrentUtmPosition; } }



		/// <summary>
		/// Returns a clone of the current UtmPosition.
		/// </summary>
		/// <returns>A clone of the current UtmPosition.</returns>
		public UtmPosition Clone() { return new UtmPosition(this.Zone, this.Easting, this.Northing, this.Ellipsoid.Type); }

		/// <summary>
		/// Calculates the speed between two UTM positions.
		/// </summary>
		/// <param name="destination">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="time">Time used in the calculation.</param>
		/// <returns>Speed between the UtmPosition and the specified UtmPosition, based on the Time specified.</returns>
		/// <remarks>The SpeedTo method calculates the speed between two UTM positions, based on the time specified, returning a new Speed with the results.  
		/// The value can then be output into various forms, such as kilometers an hour (<font face="Courier New">Speed.KilometersPerHour</font>) or mils 
		/// per minute (<font face="Courier New">Speed.MilesPerMinute</font>).</remarks>
		public Speed SpeedTo(UtmPosition destination, TimeSpan time)
		{
			// Both ends are converted to latitude and longitude first, so positions in different
			// zones can be compared.
			return Position.SpeedTo(this.ToPosition(), destination.ToPosition(), time);
		}
		/// <summary>
		/// Calculates the speed between two UTM positions.
		/// </summary>
		/// <param name="start">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="destination">UTM position denoting the location in the secondd half of the equation.</param>
		/// <param name="time">Time used in the calculation.</param>
		/// <returns>Speed between the UtmPosition and the specified UtmPosition, based on the Time specified.</returns>
		/// <remarks>The SpeedTo method calculates the speed between two UTM positions, based on the time specified, returning a new Speed with the results.  
		/// The value can then be output into various forms, such as kilometers an hour (<font face="Courier New">Speed.KilometersPerHour</font>) or mils 
		/// per minute (<font face="Courier New">Speed.MilesPerMinute</font>).</remarks>
		public static Speed SpeedTo(UtmPosition start, UtmPosition destination, TimeSpan time) { return start.SpeedTo(destination, time); }



		/// <summary>
		/// Calculates the time necessary to travel between two UTM positions.
		/// </summary>
		/// <param name="destination">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="speed">Speed used in the calculation.</param>
		/// <returns>Time between the UtmPosition and the specified UtmPosition, based on the Speed specified.</returns>
		/// <remarks>The TimeTo method calculates the time necessary to travel between two UTM positions, based on the speed specified, returning a TimeSpan with the results.</remarks>
		public TimeSpan TimeTo(UtmPosition destination, Speed speed)
		{
			return Position.TimeTo(this.ToPosition(), destination.ToPosition(), speed);
		}
		/// <summary>
		/// Calculates the time necessary to travel between two UTM positions.
		/// </summary>
		/// <param name="start">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="destination">UTM position denoting the location in the secondd half of the equation.</param>
		/// <param name="speed">Speed used in the calculation.</param>
		/// <returns>Time between the UtmPosition and the specified UtmPosition, based on the Speed specified.</returns>
		/// <remarks>The TimeTo method calculates the time necessary to travel between two UTM positions, based on the speed specified, returning a TimeSpan with the results.</remarks>
		public static TimeSpan TimeTo(UtmPosition start, UtmPosition destination, Speed speed) { return start.TimeTo(destination, speed); }



		/// <summary>
		/// Calculates the distance between two UTM positions.
		/// </summary>
		/// <param name="destination">UTM position denoting the location in the first half of the equation.</param>
		/// <returns>Distance between the UtmPosition and the specified UtmPosition.</returns>
		/// <remarks>The DistanceTo method calculates the distance between two UTM positions and returns a new Distance with the results.  
		/// The value can then be output into various forms, such as kilometers (<font face="Courier New">Distance.Kilometers</font>) or nautical 
		/// miles (<font face="Courier New">Speed.NauticalMiles</font>).</remarks>
		public Distance DistanceTo(UtmPosition destination)
		{
			return Position.DistanceTo(this.ToPosition(), destination.ToPosition());
		}
		/// <summary>
		/// Calculates the distance between two UTM positions.
		/// </summary>
		/// <param name="value">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="destination">UTM position denoting the location in the secondd half of the equation.</param>
		/// <returns>Distance between the UtmPosition and the specified UtmPosition.</returns>
		/// <remarks>The DistanceTo method calculates the distance between two UTM positions and returns a new Distance with the results.  
		/// The value can then be output into various forms, such as kilometers (<font face="Courier New">Distance.Kilometers</font>) or nautical 
		/// miles (<font face="Courier New">Speed.NauticalMiles</font>).</remarks>
		public static Distance DistanceTo(UtmPosition value, UtmPosition destination) { return value.DistanceTo(destination); }



		/// <summary>
		/// Calculates the distance between two UTM positions based on Speed and Time.
		/// </summary>
		/// <param name="destination">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="speed">Speed used in the first half of the equation.</param>
		/// <param name="time">Time used in the first half of the equation.</param>
		/// <returns>Distance between the UtmPosition and the specified UtmPosition.</returns>
		/// <remarks>
		/// The DistanceTo method calculates the distance between two UTM positions and returns a new Distance with the results.  
		/// The value can then be output into various forms, such as kilometers (<font face="Courier New">Distance.Kilometers</font>) or nautical 
		/// miles (<font face="Courier New">Speed.NauticalMiles</font>).
		/// <p>This method uses the Speed and Time parameters to calculate a position prose between the two end points.  This position prose point is simultaneously
		/// calculated with the given bearing in the call and uses the UtmPosition.TranslateTo method.  The intersection of the two bearings is then returned.</p>
		/// </remarks>
		public Distance DistanceTo(UtmPosition destination, Speed speed, TimeSpan time)
		{
			return Position.DistanceTo(this.ToPosition(), destination.ToPosition(), speed, time);
		}
		/// <summary>
		/// Calculates the distance between two UTM positions based on Speed and Time.
		/// </summary>
		/// <param name="start">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="destination">UTM position denoting the location in the secondd half of the equation.</param>
		/// <param name="speed">Speed used in the first half of the equation.</param>
		/// <param name="time">Time used in the first half of the equation.</param>
		/// <returns>Distance between the UtmPosition and the specified UtmPosition.</returns>
		/// <remarks>
		/// The DistanceTo method calculates the distance between two UTM positions and returns a new Distance with the results.  
		/// The value can then be output into various forms, such as kilometers (<font face="Courier New">Distance.Kilometers</font>) or nautical 
		/// miles (<font face="Courier New">Speed.NauticalMiles</font>).
		/// <p>This method uses the Speed and Time parameters to calculate a position prose between the two end points.  This position prose point is simultaneously
		/// calculated with the given bearing in the call and uses the UtmPosition.TranslateTo method.  The intersection of the two bearings is then returned.</p>
		/// </remarks>
		public static Distance DistanceTo(UtmPosition start, UtmPosition destination, Speed speed, TimeSpan time) { return start.DistanceTo(destination, speed, time); }



		/// <summary>
		/// Translates the UtmPosition to a new UTM position based on the specified bearing and distance.
		/// </summary>
		/// <param name="start">UTM position denoting the location in the first half of the equation at which the bearing is cast.</param>
		/// <param name="bearing">Clockwise bearing from the north, cast from the UtmPosition.</param>
		/// <param name="distance">Distance cast from the UtmPosition.</param>
		/// <returns>UTM position based on the specified distance and bearing from the UtmPosition.</returns>
		/// <remarks>The TranslateTo method translates between the specified UTM position and the bearing and distance supplied.  A new position is generated with the appropriate bearing and distance.</remarks>
		public static UtmPosition TranslateTo(UtmPosition start, Angle bearing, Distance distance) { return start.TranslateTo(bearing, distance); }
		/// <summary>
		/// Translates the UtmPosition to a new UTM position based on the specified bearing and distance.
		/// </summary>
		/// <param name="bearing">Clockwise bearing from the north, cast from the current UtmPosition.</param>
		/// <param name="distance">Distance cast from the current UtmPosition.</param>
		/// <returns>UTM position based on the specified distance and bearing from the UtmPosition.</returns>
		/// <remarks>The TranslateTo method translates between the specified UTM position and the bearing and distance supplied.  A new position is generated with the appropriate bearing and distance.</remarks>
		public UtmPosition TranslateTo(Angle bearing, Distance distance)
		{
			// Works on geographic coordinates and converts back, so the result may lie in a
			// different zone from the start.
			return Position.TranslateTo(this.ToPosition(), bearing, distance).ToUtmPosition();
		}



		/// <summary>
		/// Translates one position and datum to another position and datum.
		/// </summary>
		/// <param name="value">UtmPosition to be translated.</param>
		/// <param name="sourceTransformType">Molodensky transform used in calculating the translation.</param>
		/// <param name="targetTransformType">Molodensky transform used in calculating the translation.</param>
		/// <returns>UtmPosition translated from the original datum to the target datum.</returns>
		public static UtmPosition TranslateTo(UtmPosition value, MolodenskyTransformType sourceTransformType, MolodenskyTransformType targetTransformType)
		{
			return value.TranslateTo(Geodesy.GetMolodenskyTransform(sourceTransformType), Geodesy.GetMolodenskyTransform(targetTransformType));
		}
		/// <summary>
		/// Translates one position and datum to another position and datum.
		/// </summary>
		/// <param name="value">UtmPosition to be translated.</param>
		/// <param name="sourceTransform">Molodensky transform used in calculating the translation.</param>
		/// <param name="targetTransform">Molodensky transform used in calculating the translation.</param>
		/// <returns>UtmPosition translated from the original datum to the target datum.</returns>
		public static UtmPosition TranslateTo(UtmPosition value, MolodenskyTransform sourceTransform, MolodenskyTransform targetTransform) { return value.TranslateTo(sourceTransform, targetTransform); }
		/// <summary>
		/// Translates one position and datum to another position and datum.
		/// </summary>
		/// <param name="sourceTransform">Molodensky transform used in calculating the translation.</param>
		/// <param name="targetTransform">Molodensky transform used in calculating the translation.</param>
		/// <returns>UtmPosition translated from the original datum to the target datum.</returns>
		public UtmPosition TranslateTo(MolodenskyTransform sourceTransform, MolodenskyTransform targetTransform)
		{
			// The datum shift is applied to latitude and longitude, and the result is re-projected
			// to UTM.
			return Position.TranslateTo(this.ToPosition(), sourceTransform, targetTransform).ToUtmPosition();
		}
		/// <summary>
		/// Translates one position and datum to another position and datum.
		/// </summary>
		/// <param name="sourceTransformType">Molodensky transform used in calculating the translation.</param>
		/// <param name="targetTransformType">Molodensky transform used in calculating the translation.</param>
		/// <returns>UtmPosition translated from the original datum to the target datum.</returns>
		public UtmPosition TranslateTo(MolodenskyTransformType sourceTransformType, MolodenskyTransformType targetTransformType)
		{
			return Position.TranslateTo(this.ToPosition(), Geodesy.GetMolodenskyTransform(sourceTransformType), Geodesy.GetMolodenskyTransform(targetTransformType)).ToUtmPosition();
		}



		/// <summary>
		/// Translates the UtmPosition to a new position based on the specified bearing and distance.
		/// </summary>
		/// <param name="bearing">Clockwise bearing from the north, cast from the UtmPosition.</param>
		/// <param name="distance">Distance cast from the UtmPosition.</param>
		/// <remarks>The TranslateTo method translates between the UtmPosition and the bearing and distance supplied.  If successful, the UtmPosition will now contain the new location.</remarks>
		public void Translate(Angle bearing, Distance distance)
		{
			// The move goes through latitude and longitude, so crossing a zone boundary yields a
			// new zone as well as new coordinates.
			UtmPosition newPosition = Position.TranslateTo(this.ToPosition(), bearing, distance).ToUtmPosition();
			// Three setters run in turn, each raising its own event. A handler running between
			// them sees the new northing with the old easting or zone.
			this.Northing = newPosition.Northing;
			this.Easting = newPosition.Easting;
			this.Zone = newPosition.Zone;
		}
		/// <summary>
		/// Translates the UtmPosition to a new position based on the specified bearing and distance.
		/// </summary>
		/// <param name="bearing">Clockwise bearing from the north, cast from the UtmPosition.</param>
		/// <param name="distanceValue">Distance cast from the UtmPosition.</param>
		/// <param name="distanceUnit">Unit of distance specified.</param>
		/// <remarks>The TranslateTo method translates between the UtmPosition and the bearing and distance supplied.  If successful, the UtmPosition will now contain the new location.</remarks>
		public void Translate(double bearing, double distanceValue, DistanceUnit distanceUnit) { this.Translate(new Azimuth(bearing), new Distance(distanceValue, distanceUnit)); }



		/// <summary>
		/// Calculates the crossing point between two position by their respective bearings.
		/// </summary>
		/// <param name="start">UTM position in the first half of the equation.</param>
		/// <param name="startBearing">Clockwise bearing from the north, cast from the UTM position.</param>
		/// <param name="destination">UTM position in the second half of the equation.</param>
		/// <param name="destinationBearing">Clockwise bearing from the north, cast from the UTM position.</param>
		/// <returns>UTM position based on the two UTM positions and their respective cast bearings.</returns>
		/// <remarks>The IntersectionOf method calculates the point of intersection of two UTM positions and their respective cast bearings.</remarks>
		public static UtmPosition IntersectionOf(UtmPosition start, Angle startBearing, UtmPosition destination, Angle destinationBearing) { return start.IntersectionOf(startBearing, destination, destinationBearing); }
		/// <summary>
		/// Calculates the crossing point between two position by their respective bearings.
		/// </summary>
		/// <param name="startBearing">Clockwise bearing from the north, cast from the current UTM position.</param>
		/// <param name="destination">UTM position in the second half of the equation.</param>
		/// <param name="destinationBearing">Clockwise bearing from the north, cast from the UTM position.</param>
		/// <returns>UTM position based on the two UTM positions and their respective cast bearings.</returns>
		/// <remarks>The IntersectionOf method calculates the point of intersection of two UTM positions and their respective cast bearings.</remarks>
		public UtmPosition IntersectionOf(Angle startBearing, UtmPosition destination, Angle destinationBearing)
		{
			return Position.IntersectionOf(this.ToPosition(), startBearing, destination.ToPosition(), destinationBearing).ToUtmPosition();
		}



		/// <summary>
		/// Calculates the inital bearing between two UTM positions.
		/// </summary>
		/// <param name="start">UTM position denoting the location in the first half of the equation.</param>
		/// <param name="destination">UTM position denoting the location in the secondd half of the equation.</param>
		/// <returns>Azimuth bearing from the north.</returns>
		/// <remarks>The InitialBearingTo method calculates the angle, in azimuths from the north, to travel from a specified position to a different position.  The specified
		/// position and the method's UtmPosition must reside in the same UTM zone.  Additionally, the two positions must not be the same in their Easting or Northing.  These
		/// two values must be different.</remarks>
		public static Azimuth InitialBearingTo(UtmPosition start, UtmPosition destination) { return start.InitialBearingTo(destination); }
		/// <summary>
		/// Calculates the inital bearing between two UTM positions.
		/// </summary>
		/// <param name="destination">UTM position denoting the location in the second half of the equation.</param>
		/// <returns>Initial bearing from the north.</returns>
		/// <remarks>The InitialBearingTo method calculates the angle, in azimuths from the north, to travel from a specified position to a different position.  The specified
		/// position and the method's UtmPosition must reside in the same UTM zone.  Additionally, the two positions must not be the same in their Easting or Northing.  These
		/// two values must be different.</remarks>
		public Azimuth InitialBearingTo(UtmPosition destination)
		{
			// Bearing starts at zero, so a destination straight north (xDistance 0, yDistance >=
			// 0) yields 0 degrees. The same happens when both points coincide.
			Radian bearing = (new Radian(0));
			double xDistance = 0;
			double yDistance = 0;

			// Only grid eastings and northings are differenced, so the result is a grid bearing
			// within one zone. Zone number and letter are not compared.
			xDistance = destination.Easting.Value - this.Easting.Value;
			yDistance = destination.Northing.Value - this.Northing.Value;

			if (xDistance == 0)
			{
				if (yDistance < 0)
					bearing.Value = Math.PI; //bearing to the south
			}
			else
				bearing.Value = -Math.Atan(yDistance / xDistance) + Math.PI / 2;

			// Atan only covers -pi/2 to pi/2, so western targets need a half turn. For example, dx
			// = -100 and dy = 100 give 3pi/4 + pi = 7pi/4, which is 315 degrees.
			if (xDistance < 0)
				bearing.Value += Math.PI;

			return new Azimuth(bearing.ToAngle().DecimalDegrees);
		}



		
		/// <summary>
		/// Gets or sets the Northing portion of the UTM coordinate.
		/// </summary>
		public Distance Northing
		{
			get { return this.pNorthing; }
			set
			{
				// Values are stored in meters, and the comparison is made in meters. A value equal
				// in another unit therefore raises no event.
				value = value.ToMeters();

				// NorthingChanged fires only on a real change, so handlers may set Northing again
				// without looping.
				if (this.pNorthing.Equals(value))
					return;
				
				this.pNorthing = value;

				if (this.NorthingChanged != null)
					this.NorthingChanged(this, new UtmPositionEventArgs(this));
			}
		}
		/// <summary>
		/// Gets or sets the Easting portion of the UTM coordinate.
		/// </summary>
		public Distance Easting
		{
			get { return this.pEasting; }
			set
			{
				value = value.ToMeters();

				if (this.pEasting.Equals(value))
					return;

				this.pEasting = value;

				if (this.EastingChanged != null)
					this.EastingChanged(this, new UtmPositionEventArgs(this));
			}

		}
		/// <summary>
		/// Gets or sets the Zone Number portion of the UTM coordinate.
		/// </summary>
		public int ZoneNumber
		{
			get { return this.pZoneNumber; }
			set
			{
				if (this.pZoneNumber == value)
					return;

				this.pZoneNumber = value;
				// The cached zone text is rebuilt from number and letter so that Zone stays
				// consistent with them. For example, 15 and UtmZone.R give "15R".
				this.pZone = this.pZoneNumber + this.pZoneLetter.ToString();

				if (this.ZoneChanged != null)
					this.ZoneChanged(this, new UtmPositionEventArgs(this));
			}
		}
		/// <summary>
		/// Gets or sets the UTM Zone for the current UtmPosition.
		/// </summary>
		public string Zone
		{
			get { return this.pZone; }
			set
			{
				int i = 0;
				bool foundLetter = false;

				// Upper-casing and trimming come before the checks, so " 15r " is accepted as
				// "15R".
				value = value.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim();
				
				if (value.Length == 0)
					throw new ArgumentNullException("Zone", "The Zone of a UTM Position cannot be a blank value.");

				string letter = "";
				System.Text.StringBuilder intBuilder = new System.Text.StringBuilder();

				// Digits are collected wherever they appear, so "R15" and "15R" give the same zone
				// number. A second letter throws a FormatException.
				for (i = 0; i <= value.Length -1; i++)
				{
					if (Char.IsLetter(value[i]))
					{
						if (foundLetter == true)
							throw new FormatException("Duplicate zone identifiers are not allowed.");

						foundLetter = true;
						letter = value.Substring(i, 1).ToUpper(System.Globalization.CultureInfo.InvariantCulture);
					}
					else if (Char.IsNumber(value, i))
					{
						intBuilder.Append(value.Substring(i, 1));
					}
					else
						throw new ArgumentException("Invalid UTM zone characters were encountered.  Only one character is allowed for a zone letter.");
				}

				string zoneNumberCharacters = intBuilder.ToString();

				if (zoneNumberCharacters.Length == 0 == true & letter.Length == 0)
					throw new ArgumentException("No zone number could be extracted during parsing.  A UtmPosition cannot be created.");

				// Convert.ToInt32 throws an OverflowException for a digit run too long for an int.
				// Any exception here leaves every field unchanged, because the fields are only
				// assigned below.
				int zoneNumber = Convert.ToInt32(zoneNumberCharacters, System.Globalization.CultureInfo.InvariantCulture);

				switch (letter)
				{
					case "C": pZoneLetter = UtmZone.C; break;
					case "D": pZoneLetter = UtmZone.D; break;
					case "E": pZoneLetter = UtmZone.E; break;
					case "F": pZoneLetter = UtmZone.F; break;
					case "G": pZoneLetter = UtmZone.G; break;
					case "H": pZoneLetter = UtmZone.H; break;
					case "J": pZoneLetter = UtmZone.J; break;
					case "K": pZoneLetter = UtmZone.K; break;
					case "L": pZoneLetter = UtmZone.L; break;
					case "M": pZoneLetter = UtmZone.M; break;
					case "N": pZoneLetter = UtmZone.N; break;
					case "P": pZoneLetter = UtmZone.P; break;
					case "Q": pZoneLetter = UtmZone.Q; break;
					case "R": pZoneLetter = UtmZone.R; break;
					case "S": pZoneLetter = UtmZone.S; break;
					case "T": pZoneLetter = UtmZone.T; break;
					case "U": pZoneLetter = UtmZone.U; break;
					case "V": pZoneLetter = UtmZone.V; break;
					case "W": pZoneLetter = UtmZone.W; break;
					case "X": pZoneLetter = UtmZone.X; break;
					default: if (letter.Length > 0) throw new ArgumentException("Invalid UTM zone letter."); break;
				}

				// The zone number and zone text are written directly, bypassing the ZoneNumber
				// setter. ZoneChanged is raised once, even when the value is unchanged. A zone
				// without a letter keeps the letter it had, as the ZoneNumber setter does.
				this.pZoneNumber = zoneNumber;
				this.pZone = this.pZoneNumber + this.pZoneLetter.ToString();

				if (this.ZoneChanged != null)
					this.ZoneChanged(this, new UtmPositionEventArgs(this));
			}
		}
		/// <summary>
		/// Gets or sets the UTM Zone Letter portion of the UTM coordinate.
		/// </summary>
		public UtmZone ZoneLetter
		{
			get { return this.pZoneLetter; }
			set
			{
				if (this.pZoneLetter == value)
					return;

				this.pZoneLetter = value;
				// Keeps the cached Zone text in step with the letter, as the ZoneNumber setter
				// does with the number.
				this.pZone = this.pZoneNumber + this.pZoneLetter.ToString();

				if (this.ZoneChanged != null)
					this.ZoneChanged(this, new UtmPositionEventArgs(this));
			}
		}
		/// <summary>
		/// Gets or sets the <see cref="Ellipsoid"/> of this UtmPosition.
		/// </summary>
		public Ellipsoid Ellipsoid
		{
			// Only the ellipsoid type is stored, and every read looks the ellipsoid up again
			// through Geodesy.
			get { return Geodesy.GetEllipsoid(this.pEllipsoidType); }
			set { this.pEllipsoidType = value.Type; }
		}



		/// <summary>
		/// Converts the current UtmPosition to a new UtmPosition based on the specified ellipsoid parameter.
		/// </summary>
		/// <param name="ellipsoid">Ellipsoid to be used in the conversion.</param>
		/// <returns>UtmPosition based on the specified ellipsoid of the current UtmPosition.</returns>
		/// <remarks>The ToEllipsoid method uses the specified Ellipsoid object, recalculates the Easting and Northing coordinates and returns a new UtmPosition with the appropriate calculations.</remarks>
		public UtmPosition ToEllipsoid(Ellipsoid ellipsoid) { return ToEllipsoid(ellipsoid.Type); }
		/// <summary>
		/// Converts the current UtmPosition to a new UtmPosition based on the specified ellipsoid parameter.
		/// </summary>
		/// <param name="ellipsoidType">EllipsoidType to be used in the conversion.</param>
		/// <returns>UtmPosition based on the specified ellipsoid of the current UtmPosition.</returns>
		/// <remarks>The ToEllipsoid method uses the specified Ellipsoid object, recalculates the Easting and Northing coordinates and returns a new UtmPosition with the appropriate calculations.</remarks>
		public UtmPosition ToEllipsoid(EllipsoidType ellipsoidType)
		{
			// Re-projects through latitude and longitude using this position's own ellipsoid
			// first, then projects onto the target ellipsoid.
			return this.ToPosition().ToUtmPosition(Geodesy.GetEllipsoid(ellipsoidType), System.Globalization.CultureInfo.CurrentCulture);
		}
		/// <summary>
		/// Converts the current UtmPosition to a new UtmPosition based on the specified ellipsoid parameter.
		/// </summary>
		/// <param name="value">UtmPosition to be used in the conversion.</param>
		/// <param name="ellipsoid">Ellipsoid to be used in the conversion.</param>
		/// <returns>UtmPosition based on the specified ellipsoid of the current UtmPosition.</returns>
		/// <remarks>The ToEllipsoid method uses the specified Ellipsoid object, recalculates the Easting and Northing coordinates and returns a new UtmPosition with the appropriate calculations.</remarks>
		public static UtmPosition ToEllipsoid(UtmPosition value, Ellipsoid ellipsoid) { return ToEllipsoid(value, ellipsoid.Type); }
		/// <summary>
		/// Converts the current UtmPosition to a new UtmPosition based on the specified ellipsoid parameter.
		/// </summary>
		/// <param name="value">UtmPosition to be used in the conversion.</param>
		/// <param name="ellipsoidType">EllipsoidType to be used in the conversion.</param>
		/// <returns>UtmPosition based on the specified ellipsoid of the current UtmPosition.</returns>
		/// <remarks>The ToEllipsoid method uses the specified Ellipsoid object, recalculates the Easting and Northing coordinates and returns a new UtmPosition with the appropriate calculations.</remarks>
		public static UtmPosition ToEllipsoid(UtmPosition value, EllipsoidType ellipsoidType) { return value.ToEllipsoid(ellipsoidType); }
		/// <summary>
		/// Converts the current UtmPosition to a new Position.
		/// </summary>
		/// <returns>Position based on the current UtmPosition.</returns>
		/// <remarks>The ToPosition method uses the specified UtmPosition object, recalculates the Latitude and Longitude coordinates that match the UtmPosition and returns a new Position with the appropriate calculations.</remarks>
		public Position ToPosition() { return this.ToPosition(this.Ellipsoid); }
		/// <summary>
		/// Converts the current UtmPosition to a new Position, based on the specified ellipsoid.
		/// </summary>
		/// <returns>Position based on the current UtmPosition.</returns>
		/// <remarks>The ToPosition method uses the specified UtmPosition object, recalculates the Latitude and Longitude coordinates that match the UtmPosition and returns a new Position with the appropriate calculations.</remarks>
		public Position ToPosition(EllipsoidType ellipsoidType)
		{
			return this.ToPosition(Geodesy.GetEllipsoid(ellipsoidType));
		}
		/// <summary>
		/// Converts the current UtmPosition to a new Position.
		/// </summary>
		/// <param name="ellipsoid">Ellipsoid to be used in the conversion.</param>
		/// <returns>Position based on the current UtmPosition.</returns>
		/// <remarks>The ToPosition method uses the specified UtmPosition object, recalculates the Latitude and Longitude coordinates that match the UtmPosition and returns a new Position with the appropriate calculations.</remarks>
		public Position ToPosition(Ellipsoid ellipsoid)
		{
			// Standard UTM scale factor on the central meridian. Eastings and northings are
			// divided by it to get true ground lengths.
			double k0 = 0.9996;		//scale on central meridian

			double e1; //eccentricity term

			//Calculation Constants
			double a = ellipsoid.EquatorialRadius.Value;
			double eccSquared = ellipsoid.EccentricitySquared;
			double eccPrimeSquared = 0.0;
			// e1 is built from the ellipsoid's eccentricity squared. It drives the footpoint
			// latitude series below, so a different ellipsoid changes every later term.
			e1 = (1.0 - Math.Sqrt(1.0 - eccSquared)) / (1.0 + Math.Sqrt(1.0 - eccSquared));

			//calculated values
			double n = 0;
			double t = 0;
			double c = 0;
			double r = 0;
			double d = 0;
			double longOrigin = 0;
			double m = 0;		//arc length along meridian
			double mu = 0;
			double phi1 = 0;	//footpoint latitude
			double x = 0;
			double y = 0;
			int zoneNumber = 0;

			// Easting carries a 500,000 m false offset so the central meridian sits at x = 0. For
			// example, easting 385974 gives x = -114026, which is west of the central meridian.
			x = this.Easting.Value - 500000.0; //Remove 500,000 meter offset
			y = this.Northing.Value;
			zoneNumber = this.ZoneNumber;

			// Letters N through X are treated as northern. Every other letter, C through M
			// included, has the 10,000,000 m southern false northing taken off, which makes y
			// negative south of the equator.
			switch (this.ZoneLetter.ToString())
			{
				case "N":
				case "P":
				case "Q":
				case "R":
				case "S":
				case "T":
				case "U":
				case "V":
				case "W":
				case "X": // NORTHERN HEMISPHERE
					break;
				default: // SOUTHERN HEMISPHERE
					y -= 10000000.0; // Remove 10,000,000 meter offset used for southern hemisphere
					break;
			}

			// Each zone is 6 degrees wide, starting at -180, and the +3 moves to the zone's
			// centre. Zone 15 gives (15 - 1) * 6 - 180 + 3 = -93 degrees.
			longOrigin = (zoneNumber - 1) * 6 - 180 + 3; //+3 puts origin in middle of zone

			eccPrimeSquared = eccSquared / (1.0 - eccSquared);

			// Dividing out the central meridian scale factor k0 gives the true meridian arc
			// length, from which the footpoint latitude is found.
			m = y / k0;
			// mu is the rectifying latitude, in radians. The divisor is the series for the
			// meridian arc length per radian on this ellipsoid.
			mu = m / (a * (1.0 - eccSquared / 4.0 - 3.0 * eccSquared * eccSquared / 64.0 - 5.0 * eccSquared * eccSquared * eccSquared / 256.0));

			// Footpoint latitude phi1 is the latitude on the central meridian whose arc length
			// equals m. It is a series in e1 and sin of multiples of mu, all in radians.
			phi1 = mu + (3.0 * e1 / 2.0 - 27.0 * e1 * e1 * e1 / 32.0) * Math.Sin(2.0 * mu)
				+ (21.0 * e1 * e1 / 16.0 - 55.0 * e1 * e1 * e1 * e1 / 32.0) * Math.Sin(4.0 * mu)
				+ 151.0 * e1 * e1 * e1 / 96.0 * Math.Sin(6.0 * mu);

			// n, t, c and r are the footpoint's prime vertical radius, tan squared, the second
			// eccentricity term and the meridian radius of curvature. The series below need all
			// four.
			n = a / Math.Sqrt(1.0 - eccSquared * Math.Sin(phi1) * Math.Sin(phi1));
			t = Math.Tan(phi1) * Math.Tan(phi1);
			c = eccPrimeSquared * Math.Cos(phi1) * Math.Cos(phi1);
			r = a * (1.0 - eccSquared) / Math.Pow(1.0 - eccSquared * Math.Sin(phi1) * Math.Sin(phi1), 1.5);
			// d is the scaled distance from the central meridian, in radians of prime vertical
			// arc. It is zero on the central meridian, and there the latitude equals phi1 and the
			// longitude equals longOrigin.
			d = x / (n * k0);

			// Latitude is phi1 corrected by even powers of d up to d^6, then turned from radians
			// into decimal degrees.
			double latitude = new Radian(phi1 - n * Math.Tan(phi1) / r * (d * d / 2.0
				- (5.0 + 3.0 * t + 10.0 * c - 4.0 * c * c - 9.0 * eccPrimeSquared) * d * d * d * d / 24.0
				+ (61.0 + 90.0 * t + 298.0 * c + 45.0 * t * t - 252.0 * eccPrimeSquared - 3.0 * c * c) * d * d * d * d * d * d / 720.0)).ToAngle().DecimalDegrees;

			// The longitude offset uses odd powers of d up to d^5 and is divided by cos(phi1). It
			// is added to the zone's central meridian after conversion to degrees.
			double longitude = longOrigin + new Radian((d - (1.0 + 2.0 * t + c) * d * d * d / 6.0
				+ (5.0 - 2.0 * c + 28.0 * t - 3.0 * c * c + 8.0 * eccPrimeSquared + 24.0 * t * t) * d * d * d * d * d / 120.0) / Math.Cos(phi1)).ToAngle().DecimalDegrees;

			return new Position((Latitude)latitude, (Longitude)longitude, ellipsoid);
		}
		/// <summary>
		/// Converts the current UtmPosition to a new Position.
		/// </summary>
		/// <param name="value">UtmPosition to be used in the conversion.</param>
		/// <returns>Position based on the current UtmPosition.</returns>
		/// <remarks>The ToPosition method uses the specified Position object, recalculates the Latitude and Longitude coordinates that match the UtmPosition and returns a new Position with the appropriate calculations.</remarks>
		public static Position ToPosition(UtmPosition value) { return value.ToPosition(); }
		/// <summary>
		/// Converts the current UtmPosition to a new Position.
		/// </summary>
		/// <param name="value">UtmPosition to be used in the conversion.</param>
		/// <param name="ellipsoidType">Ellipsoid to be used in the conversion.</param>
		/// <returns>Position based on the current UtmPosition.</returns>
		/// <remarks>The ToPosition method uses the specified Position object, recalculates the Latitude and Longitude coordinates that match the UtmPosition and returns a new Position with the appropriate calculations.</remarks>
		public static Position ToPosition(UtmPosition value, EllipsoidType ellipsoidType) { return value.ToPosition(Geodesy.GetEllipsoid(ellipsoidType)); }



		/// <summary>
		/// Determines whether the specified String object is equal to the current UtmPosition.
		/// </summary>
		/// <param name="value">Specified String object.</param>
		/// <returns>True if the specified String is equal to the current UtmPosition; otherwise, false.</returns>
		/// <remarks>The Equals method tests whether or not the supplied String is equal to the invoked UtmPosition value.  This method will convert the String to a UtmPosition, thus conversion may also throw an exception if the String cannot be converted.</remarks>
		public bool Equals(string value) { return this.Equals(new UtmPosition(value)); }
		/// <summary>
		/// Determines whether the specified UTM Information and the current UtmPosition are the same.
		/// </summary>
		/// <param name="zoneLetter">Specified UTM zone number and letter.</param>
		/// <param name="easting">Value to test in the Easting, the measurement along the x-axis of the UTM coordinate system.</param>
		/// <param name="northing">Value to test in the Northing, the measurement along the y-axis of the UTM coordinate system.</param>
		/// <returns>True if the specified UTM information and current UtmPosition are the same; otherwise, false.</returns>
		/// <remarks>The Equals method tests whether or not the current UtmPosition and specified UTM information are equal.  This method uses four decimals to equality.</remarks>
		public bool Equals(UtmZone zoneLetter, double easting, double northing) { return this.Equals(zoneLetter, easting, northing, 4); }
		/// <summary>
		/// Determines whether the specified UTM Information and the current UtmPosition are the same.
		/// </summary>
		/// <param name="zoneLetter">Specified UTM zone number and letter.</param>
		/// <param name="easting">Value to test in the Easting, the measurement along the x-axis of the UTM coordinate system.</param>
		/// <param name="northing">Value to test in the Northing, the measurement along the y-axis of the UTM coordinate system.</param>
		/// <param name="decimals">Decimal places to compare.</param>
		/// <returns>True if the specified UTM information and current UtmPosition are the same; otherwise, false.</returns>
		/// <remarks>The Equals method tests whether or not the current UtmPosition and specified UTM information are equal.  The decimals parameter specifies how precise the test should be.  A test
		/// with two decimals is accurate to 100 meters, whereas a test accurate to  four decimals is accurate to one tenth of a meter.</remarks>
		public bool Equals(UtmZone zoneLetter, double easting, double northing, int decimals) { return this.Equals(new UtmPosition(zoneLetter, easting, northing), decimals); }
		/// <summary>
		/// Determines whether the specified UtmPosition is equal to the current UtmPosition.
		/// </summary>
		/// <param name="value">Specified UtmPosition object.</param>
		/// <returns>True if the specified UtmPosition is equal to the current UtmPosition; otherwise, false.</returns>
		/// <remarks>The Equals method tests whether or not the current UtmPosition and specified UtmPosition are equal.  This method uses four decimals to equality, accurate to onetenth of a meter.</remarks>
		public bool Equals(UtmPosition value)
		{
			// The zone number, the zone letter and the two coordinates are compared, the
			// coordinates to four decimals of meters.
			if (this.ZoneNumber != value.ZoneNumber || this.ZoneLetter != value.ZoneLetter)
				return false;
			else if (this.Northing.Equals(value.Northing, 4) == false)
				return false;
			else if (this.Easting.Equals(value.Easting, 4) == false)
				return false;

			return true;
		}
		/// <summary>
		/// Determines whether the specified UtmPosition and the current UtmPosition are the same.
		/// </summary>
		/// <param name="value">Specified UtmPosition object.</param>
		/// <param name="decimals">Decimal places to compare.</param>
		/// <returns>True if the specified UtmPosition and current UtmPosition are the same; otherwise, false.</returns>
		/// <remarks>The Equals method tests whether or not the current UtmPosition and specified UtmPosition are equal.  The decimals parameter specifies how precise the test should be.  A test
		/// with two decimals is accurate to 100 meters, whereas a test accurate to  four decimals is accurate to one tenth of a meter.</remarks>
		public bool Equals(UtmPosition value, int decimals)
		{
			if (this.ZoneNumber != value.ZoneNumber || this.ZoneLetter != value.ZoneLetter)
				return false;
			else if (this.Northing.Equals(value.Northing, decimals) == false)
				return false;
			else if (this.Easting.Equals(value.Easting, decimals) == false)
				return false;

			return true;
		}
		/// <summary>
		/// Determines whether the specified Object is equal to the current UtmPosition.
		/// </summary>
		/// <param name="value">Specified Object.</param>
		/// <returns>True if the specified Object is equal to the current UtmPosition; otherwise, false</returns>
		/// <remarks>The Equals method tests whether or not the current UtmPosition and specified Object are equal.  This method uses four decimals to equality, accurate to one tenth of a meter,
		/// and returns false for all Objects other than UtmPosition objects.</remarks>
		public override bool Equals(object value) { return value is UtmPosition ? this.Equals((UtmPosition)value) : false; }
		/// <summary>
		/// Returns the hash code for the UtmPosition.
		/// </summary>
		/// <returns>Hash code for the UtmPosition.</returns>
		/// <remarks>The GetHashCode method combines the hash codes of the zone letter, Easting and Northing by their remainders and returns a single hash code representation.</remarks>
		public override int GetHashCode() { return this.ZoneLetter.GetHashCode() % this.Easting.ToMeters().GetHashCode() % this.Northing.ToMeters().GetHashCode(); }



		/// <summary>
		/// Converts the specified string representation of a UtmPosition to its UtmPosition equivalent.
		/// </summary>
		/// <param name="value">String containing a UtmPosition value</param>
		/// <returns>UtmPosition based on the specified string value.</returns>
		/// <remarks>The Parse method converts the supplied string value into a UtmPosition object for the current culture.  The referenced string must be a UTM position in the form of "13N 382312 32828727 N", where:
		/// <items>
		/// <list type="number">Zone Number (13)</list>
		/// <list type="letter">Zone Letter (N)</list>
		/// <list type="bullet">Easting (382312)</list>
		/// <list type="image">Northing 32828727 (N)</list>
		/// </items>
		/// For more information on UTM coordinate formatting, see: <see href="http://earth-info.nga.mil/GandG/publications/tm8358.1/pdf/Chapter2.pdf">TM 8358.1 UTM Grid System (University of Texas at Austin)</see>
		/// </remarks>
		/// <exception cref="System.FormatException"><paramref name="value"/> does not contain a number. <p/>-or- <p/>The first non-white-space character in <paramref name="value"/> is not a sign or a number. <p/>-or- <p/>The first non-white-space character in <paramref name="value"/> is not a sign or a number. <p/>-or- <p/>There is a sign, but not before the first number in <paramref name="value"/>.</exception>
		/// <exception cref="System.OverflowException"><paramref name="value"/> represents a number that is less than <see cref="System.UInt32.MinValue"/> or greater than <see cref="System.UInt32.MaxValue"/>.</exception>
		/// <exception cref="System.ArgumentException">The length of <paramref name="value"/> is greater than zero and the first character in <paramref name="value"/> is a negative sign.</exception>
		/// <exception cref="System.ArgumentNullException"><paramref name="value"/> is a null reference (Nothing in Visual Basic).</exception>
		public static UtmPosition Parse(string value) { return Parse(value, System.Globalization.CultureInfo.CurrentCulture); }
		/// <summary>
		/// Converts the specified string representation of a UtmPosition to its UtmPosition equivalent.
		/// </summary>
		/// <param name="value">String containing a UtmPosition value.</param>
		/// <param name="formatProvider">Format parameters.</param>
		/// <returns>UtmPosition based on the specified string value.</returns>
		/// <remarks>The Parse method converts the supplied string value into a UtmPosition object using the format parameters supplied.  The referenced string must be a UTM position in the form of "13N 382312 32828727 N", where:
		/// <items>
		/// <list type="number">Zone Number (13)</list>
		/// <list type="letter">Zone Letter (N)</list>
		/// <list type="bullet">Easting (382312)</list>
		/// <list type="image">Northing 32828727 (N)</list>
		/// </items>
		/// For more information on UTM coordinate formatting, see: <see href="http://earth-info.nga.mil/GandG/publications/tm8358.1/pdf/Chapter2.pdf">TM 8358.1 UTM Grid System (University of Texas at Austin)</see>
		/// </remarks>
		/// <exception cref="System.FormatException"><paramref name="value"/> does not contain a number. <p/>-or- <p/>The first non-white-space character in <paramref name="value"/> is not a sign or a number. <p/>-or- <p/>The first non-white-space character in <paramref name="value"/> is not a sign or a number. <p/>-or- <p/>There is a sign, but not before the first number in <paramref name="value"/>.</exception>
		/// <exception cref="System.OverflowException"><paramref name="value"/> represents a number that is less than <see cref="System.UInt32.MinValue"/> or greater than <see cref="System.UInt32.MaxValue"/>.</exception>
		/// <exception cref="System.ArgumentException">The length of <paramref name="value"/> is greater than zero and the first character in <paramref name="value"/> is a negative sign.</exception>
		/// <exception cref="System.ArgumentNullException"><paramref name="value"/> is a null reference (Nothing in Visual Basic).</exception>
		public static UtmPosition Parse(string value, IFormatProvider formatProvider)
		{
			// Null and empty input are rejected before the try, so they throw
			// ArgumentNullException directly instead of a GpsException.
			if (value == null || value.Length == 0)
				throw new ArgumentNullException("value", "The Parse method requires a decimal or sexagesimal measurement.");

			try
			{
				Distance northing = new Distance(0, DistanceUnit.Meters);
				Distance easting = new Distance(0, DistanceUnit.Meters);
				int zoneNumber = 0;
				string zoneLetter = "";
				string zone = "";
				bool zoneLetterDetermined = false;
				bool zoneNumberDetermined = false;
				bool northingDetermined = false;

				// Upper-casing happens first so that the unit and "ZONE" words are removed
				// whatever their case. Commas become spaces so that they act as word separators.
				// A metre "M" is dropped from the coordinates below, because M is also a zone letter.
				value = value.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Replace(",", " ").Replace("METERS", "").Replace("METRES", "").Replace("ZONE", "").Replace("  ", " ").Trim();

				// A space before any letter is dropped so that a letter sticks to the number
				// before it. For example, "15 R 385974 E 3328665 N" becomes "15R 385974E
				// 3328665N".
				value = value.Replace(" A", "A").Replace(" B", "B").Replace(" C", "C").Replace(" D", "D");
				value = value.Replace(" E", "E").Replace(" F", "F").Replace(" G", "G").Replace(" H", "H");
				value = value.Replace(" I", "I").Replace(" J", "J").Replace(" K", "K").Replace(" L", "L");
				value = value.Replace(" M", "M").Replace(" N", "N").Replace(" O", "O").Replace(" P", "P");
				value = value.Replace(" Q", "Q").Replace(" R", "R").Replace(" S", "S").Replace(" T", "T");
				value = value.Replace(" U", "U").Replace(" V", "V").Replace(" W", "W").Replace(" X", "X");
				value = value.Replace(" Y", "Y").Replace(" Z", "Z");

				// A leading lone letter such as "S 12 ..." is joined to the following word, giving
				// "S12 ...". Replace acts on every occurrence of that two-character text.
				if (Char.IsLetter(value, 0) && value.Substring(1, 1) == " ")
				{
					value = value.Replace(value.Substring(0, 2), value.Substring(0, 1));
				}

				string[] splitCoords = value.Split(' ');

				// After the merging above, a valid value splits into zone, easting and northing
				// words. Four or more words are rejected.
				if (splitCoords.Length >= 4)
					throw new ArgumentException("Only three individual words are allowed during UTM parsing.  Use a three-word format such as \"S12 012345 012345\".");

				int i;

				foreach (string combinedPosition in splitCoords)
				{
					switch (combinedPosition.Length)
					{
						// A one-character word holds no zone number and no coordinate, so it is
						// skipped.
						case 1: //single letter zone identifier
							continue;
						// Two- or three-character words are read as the zone. The letter may sit
						// before, between or after the digits, but there may be only one letter
						// and one zone word.
						case 2: // F3
						case 3: // F45 or 3F5
							if (zoneNumberDetermined)
								throw new ArgumentException("Zone information can only be specified once in a UTM coordinate");

							System.Text.StringBuilder intBuilder = new System.Text.StringBuilder();
							for (i = 0; i <= combinedPosition.Length - 1; i++)
							{
								if (Char.IsLetter(combinedPosition[i]))
								{
									if (zoneLetterDetermined)
										throw new ArgumentException("Invalid UTM zone information was encountered.");

									zoneLetterDetermined = true;

									zoneLetter = combinedPosition.Substring(i, 1);
								}
								else if (Char.IsNumber(combinedPosition, i))
								{
									intBuilder.Append(combinedPosition.Substring(i, 1));
								}
								else
									throw new ArgumentException("Invalid UTM zone characters were encountered.  Only one character is allowed for a zone letter.");
							}

							string zoneNumberCharacters = intBuilder.ToString();

							if (zoneNumberCharacters.Length == 0)
								throw new ArgumentException("No zone number could be extracted during parsing.  A UtmPosition cannot be created.");

							zoneNumber = Convert.ToInt32(zoneNumberCharacters, formatProvider);

							// The zone text here is letter then number, such as "R15". The Zone
							// setter accepts this because it scans for the letter anywhere in the
							// string.
							zone = zoneLetter + zoneNumber.ToString();

							zoneNumberDetermined = true;

							break;
						// Words of four or more characters are taken as easting or northing values
						// in meters.
						default:
							bool isEasting = false;

							//determines if the 'easting' string is a true easting, or is actually a northing.
							//the construction of the if chain is critical
							if (combinedPosition.IndexOf("E") != -1)
								isEasting = true;
							else if (combinedPosition.IndexOf("N") != -1)
								isEasting = false;
							else if (northingDetermined)
								isEasting = false;
							else
								isEasting = true;


							// The markers are removed before the number is parsed. What remains
							// must parse as a double under formatProvider.
							string strippedEastingNorthing = combinedPosition.Replace("N", "").Replace("E", "").Replace("M", "");

							if (isEasting)
							{
								easting = new Distance(double.Parse(strippedEastingNorthing, formatProvider), DistanceUnit.Meters);
								// The flag is named for the northing but is set on reading an
								// easting, so that the next unmarked value is taken as the
								// northing.
								northingDetermined = true;
							}
							else
								northing = new Distance(double.Parse(strippedEastingNorthing, formatProvider), DistanceUnit.Meters);

							break;
					}
				}

				// A missing easting or northing stays at the zero meters set above. If no zone
				// word was found, zone is empty and the Zone setter rejects it.
				return new UtmPosition(zone, easting, northing);
			}
			catch (Exception ex)
			{
				// Every failure inside the try, whatever its type, reaches the caller as a
				// GpsException with the original as its inner exception.
				throw new GpsException("A new UTM position object could not be created because the specified value was invalid.", ex);
			}
		}



		/// <summary>
		/// Converts the current UtmPosition to a String equivalent with format parameter "G" and the Current culture information.
		/// </summary>
		/// <returns>String value of the current UtmPosition</returns>
		public override string ToString() { return this.ToString("g", System.Globalization.CultureInfo.CurrentCulture); }
		/// <summary>
		/// Converts the current UtmPosition to a String equivalent with Current culture information.
		/// </summary>
		/// <param name="format">Format to be applied to the string</param>
		/// <returns>String value of the current UtmPosition</returns>
		public string ToString(string format) { return this.ToString(format, System.Globalization.CultureInfo.CurrentCulture); }
		/// <summary>
		/// Converts the current UtmPosition to a String equivalent.
		/// </summary>
		/// <param name="format">Format to be applied to the string</param>
		/// <param name="formatProvider">Format parameters</param>
		/// <returns>The string representation of the value of this UtmPosition, formatted as specified by the format and formatProvider parameters</returns>
		/// <remarks>
		/// <b>(G)eneral Format</b>  Outputs the position as a three character zone identifier (including zone number and letter), a six decimal place Easting, and a decimal place Northing.
		/// <p/>
		/// <b>ZZZ EEEEEE.EEE NNNNNN.NNN</b>  Outputs the described coordinates from the distance measures specified.
		/// <list type="bullet">
		/// <list type="bullet">"ZZZ" - Indicates the Zone Number and Zone Letter.</list>
		/// <list type="bullet">"EEEEEE.EEE" - Indicates the Easting, with the specified number of digits (E).</list>
		/// <list type="bullet">"NNNNNN.NNN" - Indicates the Northing, with the specified number of digits (N).</list>
		/// </list>
		/// <b>Example</b>  09N 399480 4820445 (or 9N 399480.0000 4820445.0000)</remarks>
		public string ToString(string format, IFormatProvider formatProvider)
		{
			// formatProvider must be a CultureInfo. Any other provider makes this cast throw an
			// InvalidCastException, which is raised outside the try.
			System.Globalization.CultureInfo culture = (System.Globalization.CultureInfo)formatProvider;

			int firstIndex = 0;
			int lastIndex = 0;
			string formatSegment = null;
			string stringSegment = null;

			try
			{
				// A null format throws inside the try and is therefore reported as a
				// FormatException.
				format = format.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim();

				switch (format)
				{
					case "G":
						// "G" expands to zone, then easting and northing with three decimals. For
						// example, 385974 becomes "385974.000".
						format = "ZZZ EEEEEE.EEE NNNNNN.NNN";
						break;
				}

				firstIndex = format.IndexOf("E");
				if (firstIndex > -1)
				{
					lastIndex = format.LastIndexOf("E");
					formatSegment = format.Substring(firstIndex, lastIndex - firstIndex + 1);

					// Placeholder letters become digit zeros to form a .NET custom numeric format.
					// For example, "EEEEEE.EEE" becomes "000000.000".
					stringSegment = formatSegment.Replace("E", "0");

					// The easting is written in meters, formatted with the chosen culture's
					// decimal separator.
					format = format.Replace(formatSegment, this.Easting.ToMeters().Value.ToString(stringSegment, culture));
				}

				firstIndex = format.IndexOf("N");
				if (firstIndex > -1)
				{
					lastIndex = format.LastIndexOf("N");
					formatSegment = format.Substring(firstIndex, lastIndex - firstIndex + 1);

					stringSegment = formatSegment.Replace("N", "0");

					format = format.Replace(formatSegment, this.Northing.ToMeters().Value.ToString(stringSegment, culture));
				}

				// The whole span from the first Z to the last Z is replaced by the zone text. The
				// letters between them count as part of that span. The zone goes in last, so its
				// letter, such as the N of "15N", is never read as an easting or northing span.
				firstIndex = format.IndexOf("Z");
				if (firstIndex > -1)
				{
					lastIndex = format.LastIndexOf("Z");
					formatSegment = format.Substring(firstIndex, lastIndex - firstIndex + 1);

					format = format.Replace(formatSegment, this.Zone);
				}

				return format;
			}
			catch (Exception ex)
			{
				// Any failure in formatting is reported as a FormatException that wraps the cause.
				throw new FormatException("The UTM position information could not be formatted into a string value.", ex);
			}
		}





	}
}
