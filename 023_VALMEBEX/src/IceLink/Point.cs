namespace VALMEBEX.IceLink {

	/// <summary>
	/// Represents a point.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Point {

		/// <summary>
		/// Created on first read of Empty and shared by every later caller. Point is mutable, so
		/// setting X or Y on the instance Empty returns changes the value every later reader sees.
		/// </summary>
		private static Point _Empty;

		private int _X;
		private int _Y;

		/// <summary>
		/// An empty point.
		/// </summary>
		public static Point Empty {
			get {
				if (_Empty == null) {
					_Empty = new Point();
				}
				return _Empty;
			}
		}

		/// <summary>
		/// The X-coordinate.
		/// </summary>
		public int X {
			get {
				return _X;
			}
			set {
				_X = value;
			}
		}

		/// <summary>
		/// The Y-coordinate.
		/// </summary>
		public int Y {
			get {
				return _Y;
			}
			set {
				_Y = value;
			}
		}

		/// <summary>
		/// Default point constructor.
		/// </summary>
		public Point ()
			: base () {
			X = 0;
			Y = 0;
		}

		/// <summary>
		/// Point constructor.
		/// </summary>
		/// <param name="x">The initial x-cordinate.</param>
		/// <param name="y">The initial y-coordinate.</param>
		public Point (int x, int y)
			: base () {
			X = x;
			Y = y;
		}

		/// <summary>
		/// Converts a Point to a JSON string.
		/// </summary>
		/// <returns>The JSON representation.</returns>
		public string ToJson () {
			return ToJson (this);
		}

		/// <summary>
		/// Converts a Point to a JSON string.
		/// </summary>
		/// <param name="point">The Point.</param>
		/// <returns>The JSON representation.</returns>
		public static string ToJson (Point point) {
			return VALMEBEX.IceLink.JsonSerializer.SerializeObject<VALMEBEX.IceLink.Point> (point, delegate(VALMEBEX.IceLink.Point obj, System.Collections.Generic.Dictionary<string, string> jsonObj) {
				jsonObj["x"] = VALMEBEX.IceLink.JsonSerializer.SerializeInteger (point.X);
				jsonObj["y"] = VALMEBEX.IceLink.JsonSerializer.SerializeInteger (point.Y);
			});
		}

		/// <summary>
		/// Converts a JSON string to a Point.
		/// </summary>
		/// <param name="pointJson">The JSON representation.</param>
		/// <returns>The Point value.</returns>
		public static VALMEBEX.IceLink.Point FromJson (string pointJson) {
			return VALMEBEX.IceLink.JsonSerializer.DeserializeObject<VALMEBEX.IceLink.Point> (pointJson, delegate() {
				return new VALMEBEX.IceLink.Point();
			}, delegate(VALMEBEX.IceLink.Point point, string name, string valueJson) {
				// Keys other than "x" and "y" are ignored, and absent keys keep the 0 set by the
				// default constructor.
				switch (name) {
				case "x":
					// Value throws InvalidOperationException if DeserializeInteger yields no
					// value.
					point.X = VALMEBEX.IceLink.JsonSerializer.DeserializeInteger (valueJson).Value;
					break;
				case "y":
					point.Y = VALMEBEX.IceLink.JsonSerializer.DeserializeInteger (valueJson).Value;
					break;
				}
			});
		}

		/// <summary>
		/// Returns the complete value of the Point in string format.
		/// </summary>
		/// <returns>The string representation.</returns>
		public override string ToString () {
			return string.Format ("{0},{1}", X.ToString (), Y.ToString ());
		}

		/// <summary>
		/// Determines whether this point has the same value as another.
		/// </summary>
		/// <param name="point">The other point.</param>
		/// <returns>true if the points are the same value, false otherwise.</returns>
		public bool IsEquivalent (
			VALMEBEX.IceLink.Point point
		) {
			return VALMEBEX.IceLink.Point.IsEquivalent (this, point);
		}

		/// <summary>
		/// Determines whether two points have the same value.
		/// </summary>
		/// <param name="point1">The first point.</param>
		/// <param name="point2">The second point.</param>
		/// <returns>true if the points are the same value, false otherwise.</returns>
		public static bool IsEquivalent (
			VALMEBEX.IceLink.Point point1,
			VALMEBEX.IceLink.Point point2
		) {
			// == is overloaded to compare values and to treat two nulls as equal, so this is not a
			// reference check.
			if (point1 == point2) {
				return true;
			}
			if (point1 == default (VALMEBEX.IceLink.Point) || point2 == default (VALMEBEX.IceLink.Point)) {
				return false;
			}
			return VALMEBEX.IceLink.Point.IsEquivalentNoCheck (point1, point2);
		}

		/// <summary>
		/// Callers must have ruled out null for both arguments, because both are dereferenced
		/// directly.
		/// </summary>
		private static bool IsEquivalentNoCheck (
			VALMEBEX.IceLink.Point point1,
			VALMEBEX.IceLink.Point point2
		) {
			// check each of the inner properties
			return point1.X == point2.X
			&& point1.Y == point2.Y;
		}

		/// <summary>
		/// Determines whether this object has the same value as another object.
		/// </summary>
		/// <param name="obj">The other object.</param>
		/// <returns>true if the points are the same value, false otherwise.</returns>
		public override bool Equals (object obj) {
			// as yields null for any other type, and Equals(Point) returns false for null.
			return Equals (obj as VALMEBEX.IceLink.Point);
		}

		/// <summary>
		/// Determines whether this point has the same value as another.
		/// </summary>
		/// <param name="point">The other point.</param>
		/// <returns>true if the points are the same value, false otherwise.</returns>
		public bool Equals (
			VALMEBEX.IceLink.Point point
		) {
			// if either is null...
			if ((object) point == null) {
				return false;
			}

			// if both are references to the same object...
			if ((object) this == (object) point) {
				return true;
			}

			// otherwise, check each of the inner properties
			return IsEquivalent (point);
		}

		/// <summary>
		/// Gets the hash code.
		/// </summary>
		/// <returns>The hash code.</returns>
		public override int GetHashCode () {
			unchecked {
				// Each field is folded in by multiply-then-add. unchecked lets the products wrap
				// instead of throwing in a checked build. Points with equal X and Y always hash
				// alike, which keeps this consistent with Equals.
				var hashCode = 859600377; 	// VALMEBEX.IceLink.Point
				hashCode = (hashCode * -1521134295) + X.GetHashCode ();
				hashCode = (hashCode * -1521134295) + Y.GetHashCode ();
				return hashCode;
			}
		}

		/// <summary>
		/// The equality operator.
		/// </summary>
		/// <param name="point1">The first point.</param>
		/// <param name="point2">The second point.</param>
		/// <returns>true if the points are the same value, false otherwise.</returns>
		public static bool operator == (Point point1, Point point2) {
			// if either is null...
			if ((object) point1 == null) {
				if ((object) point2 == null) {
					return true;
				} else {
					return false;
				}
			}
			if ((object) point2 == null) {
				return false;
			}

			// otherwise, check each of the inner properties
			return VALMEBEX.IceLink.Point.IsEquivalentNoCheck (point1, point2);
		}

		/// <summary>
		/// The inequality operator.
		/// </summary>
		/// <param name="point1">The first point.</param>
		/// <param name="point2">The second point.</param>
		/// <returns>true if the points are not the same value, false otherwise.</returns>
		public static bool operator != (Point point1, Point point2) {
			return !(point1 == point2);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <returns>The new value.</returns>
		public System.Drawing.Point ToStruct () {
			return ToStruct (this);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <param name="point">The value to copy.</param>
		/// <returns>The new value.</returns>
		public static System.Drawing.Point ToStruct (Point point) {
			// null and Point(0, 0) both map to System.Drawing.Point.Empty, which is (0, 0).
			if (point == null) {
				return System.Drawing.Point.Empty;
			}
			return new System.Drawing.Point (point.X, point.Y);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <param name="point">The value to copy.</param>
		/// <returns>The new value.</returns>
		public static VALMEBEX.IceLink.Point FromStruct (System.Drawing.Point point) {
			return new VALMEBEX.IceLink.Point (point.X, point.Y);
		}
	}

	/// <summary>
	/// Represents a rectangle.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Rectangle {

		/// <summary>
		/// Shared like Point.Empty. Its Origin and Size are its own.
		/// </summary>
		private static Rectangle _Empty;

		private Point _Origin;
		private Size _Size;

		/// <summary>
		/// An empty rectangle.
		/// </summary>
		public static Rectangle Empty {
			get {
				if (_Empty == null) {
					_Empty = new Rectangle();
				}
				return _Empty;
			}
		}

		/// <summary>
		/// The origin of the rectangle.
		/// </summary>
		public Point Origin {
			get {
				return _Origin;
			}
			set {
				// Both constructors set Origin through this setter, so it is never null
				// afterwards. That lets X, Y, ToString and ToStruct dereference it without checks.
				if (value == null) {
					throw new System.Exception ("Origin cannot be null.");
				}
				_Origin = value;
			}
		}

		/// <summary>
		/// The X-coordinate of the origin.
		/// </summary>
		public int X {
			get {
				return Origin.X;
			}
		}

		/// <summary>
		/// The Y-coordinate of the origin.
		/// </summary>
		public int Y {
			get {
				return Origin.Y;
			}
		}

		/// <summary>
		/// The size of the rectangle.
		/// </summary>
		public Size Size {
			get {
				return _Size;
			}
			set {
				// Same rule as Origin: Size is never null after construction, which Width, Height
				// and ToString rely on.
				if (value == null) {
					throw new System.Exception ("Size cannot be null.");
				}
				_Size = value;
			}
		}

		/// <summary>
		/// The width of the rectangle.
		/// </summary>
		public int Width {
			get {
				return Size.Width;
			}
		}

		/// <summary>
		/// The height of the rectangle.
		/// </summary>
		public int Height {
			get {
				return Size.Height;
			}
		}

		/// <summary>
		/// Default rectangle constructor.
		/// </summary>
		public Rectangle ()
			: base () {
			Origin = new Point();
			Size = new VALMEBEX.IceLink.Size();
		}

		/// <summary>
		/// Rectangle constructor.
		/// </summary>
		/// <param name="origin">The initial origin.</param>
		/// <param name="size">The initial size.</param>
		public Rectangle (VALMEBEX.IceLink.Point origin, VALMEBEX.IceLink.Size size)
			: base () {
			Origin = origin;
			Size = size;
		}

		/// <summary>
		/// Converts a Rectangle to a JSON string.
		/// </summary>
		/// <returns>The JSON representation.</returns>
		public string ToJson () {
			return ToJson (this);
		}

		/// <summary>
		/// Converts a Rectangle to a JSON string.
		/// </summary>
		/// <param name="rectangle">The Rectangle.</param>
		/// <returns>The JSON representation.</returns>
		public static string ToJson (Rectangle rectangle) {
			return VALMEBEX.IceLink.JsonSerializer.SerializeObject<VALMEBEX.IceLink.Rectangle> (rectangle, delegate(VALMEBEX.IceLink.Rectangle obj, System.Collections.Generic.Dictionary<string, string> jsonObj) {
				if (rectangle.Origin != (VALMEBEX.IceLink.Point) null) {
					jsonObj["origin"] = VALMEBEX.IceLink.Point.ToJson (rectangle.Origin);
				}
				if (rectangle.Size != (VALMEBEX.IceLink.Size) null) {
					jsonObj["size"] = VALMEBEX.IceLink.Size.ToJson (rectangle.Size);
				}
			});
		}

		/// <summary>
		/// Converts a JSON string to a Rectangle.
		/// </summary>
		/// <param name="rectangleJson">The JSON representation.</param>
		/// <returns>The Rectangle value.</returns>
		public static VALMEBEX.IceLink.Rectangle FromJson (string rectangleJson) {
			return VALMEBEX.IceLink.JsonSerializer.DeserializeObject<VALMEBEX.IceLink.Rectangle> (rectangleJson, delegate() {
				// Starts from the default rectangle, so a missing "origin" or "size" key leaves
				// its empty origin or size in place. A present key replaces it with a new object.
				return new VALMEBEX.IceLink.Rectangle();
			}, delegate(VALMEBEX.IceLink.Rectangle rectangle, string name, string valueJson) {
				switch (name) {
				case "origin":
					// If Point.FromJson returns null, the Origin setter throws.
					rectangle.Origin = VALMEBEX.IceLink.Point.FromJson (valueJson);
					break;
				case "size":
					rectangle.Size = VALMEBEX.IceLink.Size.FromJson (valueJson);
					break;
				}
			});
		}

		/// <summary>
		/// Returns the complete value of the Rectangle in string format.
		/// </summary>
		/// <returns>The string representation.</returns>
		public override string ToString () {
			// For example, origin 1,2 with size 3x4 gives "1,2/3x4".
			return string.Format ("{0}/{1}", Origin.ToString (), Size.ToString ());
		}

		/// <summary>
		/// Determines whether this rectangle has the same value as another.
		/// </summary>
		/// <param name="rectangle">The other rectangle.</param>
		/// <returns>true if the rectangles are the same value, false otherwise.</returns>
		public bool IsEquivalent (
			VALMEBEX.IceLink.Rectangle rectangle
		) {
			return VALMEBEX.IceLink.Rectangle.IsEquivalent (this, rectangle);
		}

		/// <summary>
		/// Determines whether two rectangles have the same value.
		/// </summary>
		/// <param name="rectangle1">The first rectangle.</param>
		/// <param name="rectangle2">The second rectangle.</param>
		/// <returns>true if the rectangles are the same value, false otherwise.</returns>
		public static bool IsEquivalent (
			VALMEBEX.IceLink.Rectangle rectangle1,
			VALMEBEX.IceLink.Rectangle rectangle2
		) {
			if (rectangle1 == rectangle2) {
				return true;
			}
			if (rectangle1 == default (VALMEBEX.IceLink.Rectangle) || rectangle2 == default (VALMEBEX.IceLink.Rectangle)) {
				return false;
			}
			return VALMEBEX.IceLink.Rectangle.IsEquivalentNoCheck (rectangle1, rectangle2);
		}

		private static bool IsEquivalentNoCheck (
			VALMEBEX.IceLink.Rectangle rectangle1,
			VALMEBEX.IceLink.Rectangle rectangle2
		) {
			// check each of the inner properties
			return VALMEBEX.IceLink.Point.IsEquivalent (rectangle1.Origin, rectangle2.Origin)
			&& VALMEBEX.IceLink.Size.IsEquivalent (rectangle1.Size, rectangle2.Size);
		}

		/// <summary>
		/// Determines whether this object has the same value as another object.
		/// </summary>
		/// <param name="obj">The other object.</param>
		/// <returns>true if the rectangles are the same value, false otherwise.</returns>
		public override bool Equals (object obj) {
			return Equals (obj as VALMEBEX.IceLink.Rectangle);
		}

		/// <summary>
		/// Determines whether this rectangle has the same value as another.
		/// </summary>
		/// <param name="rectangle">The other rectangle.</param>
		/// <returns>true if the rectangles are the same value, false otherwise.</returns>
		public bool Equals (
			VALMEBEX.IceLink.Rectangle rectangle
		) {
			// if either is null...
			if ((object) rectangle == null) {
				return false;
			}

			// if both are references to the same object...
			if ((object) this == (object) rectangle) {
				return true;
			}

			// otherwise, check each of the inner properties
			return IsEquivalent (rectangle);
		}

		/// <summary>
		/// Gets the hash code.
		/// </summary>
		/// <returns>The hash code.</returns>
		public override int GetHashCode () {
			unchecked {
				var hashCode = -562450621; 	// VALMEBEX.IceLink.Rectangle
				// EqualityComparer.Default calls the overridden GetHashCode of Point and Size, and
				// gives 0 for null.
				hashCode = (hashCode * -1521134295) + System.Collections.Generic.EqualityComparer<VALMEBEX.IceLink.Point>.Default.GetHashCode (Origin);
				hashCode = (hashCode * -1521134295) + System.Collections.Generic.EqualityComparer<VALMEBEX.IceLink.Size>.Default.GetHashCode (Size);
				return hashCode;
			}
		}

		/// <summary>
		/// The equality operator.
		/// </summary>
		/// <param name="rectangle1">The first rectangle.</param>
		/// <param name="rectangle2">The second rectangle.</param>
		/// <returns>true if the rectangles are the same value, false otherwise.</returns>
		public static bool operator == (Rectangle rectangle1, Rectangle rectangle2) {
			// if either is null...
			if ((object) rectangle1 == null) {
				if ((object) rectangle2 == null) {
					return true;
				} else {
					return false;
				}
			}
			if ((object) rectangle2 == null) {
				return false;
			}

			// otherwise, check each of the inner properties
			return VALMEBEX.IceLink.Rectangle.IsEquivalentNoCheck (rectangle1, rectangle2);
		}

		/// <summary>
		/// The inequality operator.
		/// </summary>
		/// <param name="rectangle1">The first rectangle.</param>
		/// <param name="rectangle2">The second rectangle.</param>
		/// <returns>true if the rectangles are not the same value, false otherwise.</returns>
		public static bool operator != (Rectangle rectangle1, Rectangle rectangle2) {
			return !(rectangle1 == rectangle2);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <returns>The new value.</returns>
		public System.Drawing.Rectangle ToStruct () {
			return ToStruct (this);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <param name="rectangle">The value to copy.</param>
		/// <returns>The new value.</returns>
		public static System.Drawing.Rectangle ToStruct (Rectangle rectangle) {
			if (rectangle == null) {
				return System.Drawing.Rectangle.Empty;
			}
			return new System.Drawing.Rectangle (VALMEBEX.IceLink.Point.ToStruct (rectangle.Origin), VALMEBEX.IceLink.Size.ToStruct (rectangle.Size));
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <param name="rectangle">The value to copy.</param>
		/// <returns>The new value.</returns>
		public static VALMEBEX.IceLink.Rectangle FromStruct (System.Drawing.Rectangle rectangle) {
			// The Size constructor rejects negative dimensions. A System.Drawing.Rectangle with a
			// negative Width or Height, such as (0, 0, -5, 10), makes this throw.
			return new VALMEBEX.IceLink.Rectangle (VALMEBEX.IceLink.Point.FromStruct (rectangle.Location), VALMEBEX.IceLink.Size.FromStruct (rectangle.Size));
		}
	}
}
