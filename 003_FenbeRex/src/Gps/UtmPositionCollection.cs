using System;
using System.Collections;

namespace FenbeRex.Gps
{
	/// <summary>
	/// Represents a list of UtmPosition objects.
	/// </summary>
	/// <remarks>UtmPositionCollection represents a list of UtmPosition objects, and provides several methods for calculation, collection manipulation, and manipulation of individual UTM positions in the collection.<p/>The collection supports multiple methods and properties (<b>CopyTo</b>, <b>Count</b>, <b>GetEnumerator</b>, and <b>IsSynchronized</b>) that are similar to Stack and other types.  The UtmPosition collection object's methods can also manipulate the collection (<b>Sort</b>, <b>Insert</b>, <b>IndexOf</b>) and add (<b>Add</b>, <b>AddRange</b>)</remarks>
	public class UtmPositionCollection : System.Collections.CollectionBase
	{
		/// <summary>
		/// Gets the first UtmPosition in the collection.
		/// </summary>
		public UtmPosition First { get { return this[0]; } }
		/// <summary>
		/// Gets the last UtmPosition in the collection.
		/// </summary>
		public UtmPosition Last { get { return this[this.List.Count - 1]; } }

		/// <summary>
		/// Adds a UtmPosition to the end of the UtmPositionCollection.
		/// </summary>
		/// <param name="value">The UtmPosition to be added to the end of the UtmPositionCollection.</param>
		/// <returns>The index at which the UtmPosition has been added.</returns>
		public virtual int Add(UtmPosition value) { return this.InnerList.Add(value); }
		/// <summary>
		/// Copies the elements of a UtmPosition array to the end of the UtmPositionCollection.
		/// </summary>
		/// <param name="c">The ICollection whose elements should be added to the end of the UtmPositionCollection.</param>
		public virtual void AddRange(System.Collections.ICollection c) { this.InnerList.AddRange(c); }

		/// <summary>
		/// Returns the UtmPosition at the given index.
		/// </summary>
		public virtual UtmPosition this[int index]
		{
			// Throws an ArgumentOutOfRangeException for an index outside 0 to Count - 1. First and
			// Last throw the same way on an empty collection.
			get { return (UtmPosition)this.InnerList[index]; }
		}
		/// <summary>
		/// Returns an ArrayList of the UtmPositions contained in the collection.
		/// </summary>
		public ArrayList Items
		{
			// This is the live backing list, not a copy. Changes made through it affect the
			// collection.
			get { return this.InnerList; }
		}

		/// <summary>
		/// Removes a UtmPosition from a UtmPositionCollection.
		/// </summary>
		/// <param name="value">The UtmPosition to remove from the UtmPositionCollection.</param>
		public virtual void Remove(UtmPosition value)
		{
			// The loop walks backwards so that RemoveAt does not shift entries not yet visited.
			// Every match is removed, not just the first.
			for (int index = this.InnerList.Count - 1; index >= 0; index--)
			{
				UtmPosition position = (UtmPosition)this.InnerList[index];
				// Matching uses UtmPosition.Equals with its four-decimal tolerance, so a nearby
				// but distinct position also matches.
				if (position.Equals(value)) { this.InnerList.RemoveAt(index); }
			}
		}
		/// <summary>
		/// Removes the UtmPosition at the specified index of the UtmPositionCollection.
		/// </summary>
		/// <param name="index">The zero-based index of the UtmPosition to remove.</param>
		public virtual void RemoveAt(int index) { this.InnerList.RemoveAt(index); }
		/// <summary>
		/// Removes the UtmPosition at the specified centrality of the UtmPositionCollection.
		/// </summary>
		/// <param name="c">ICollection containing the UtmPositions to remove from the UtmPositionCollection.</param>
		public virtual void RemoveRange(System.Collections.ICollection c) { foreach (UtmPosition value in c) { this.Remove(value); } }
		/// <summary>
		/// Removes a range of UtmPositions at the specified centrality of the UtmPositionCollection.
		/// </summary>
		/// <param name="start">The zero-based starting index from which to remove the UtmPositions from the collection.</param>
		/// <param name="index">The number of UtmPositions to remove.</param>
		public virtual void RemoveRange(int start, int index) { this.InnerList.RemoveRange(start, index); }

		/// <summary>
		/// Sorts the UtmPositionCollection or a portion of it.
		/// </summary>
		public virtual void Sort() { this.InnerList.Sort(); }
		/// <summary>
		/// Sorts the UtmPositionCollection by the specified comparer.
		/// </summary>
		/// <param name="comparer">The IComparer to use when comparing UtmPosition objects in the list.</param>
		public virtual void Sort(System.Collections.IComparer comparer) { this.InnerList.Sort(comparer); }
		/// <summary>
		/// Sorts a range of UtmPositions in the UtmPositionCollection by the specified comparer.
		/// </summary>
		/// <param name="index">The zero-based starting index of the range of UtmPositions to sort.</param>
		/// <param name="count">The number of UtmPositions in the range to sort.</param>
		/// <param name="comparer">The IComparer to use when comparing UtmPosition list objects.</param>
		public virtual void Sort(int index, int count, System.Collections.IComparer comparer) { this.InnerList.Sort(index, count, comparer); }





		/// <summary>
		/// Translates all UtmPositions in the collection to a new position based on the specified bearing and distance.
		/// </summary>
		/// <param name="bearing">Clockwise bearing from the north, cast from the UtmPosition.</param>
		/// <param name="distance">Distance cast from the UtmPosition.</param>
		/// <remarks>The TranslateTo method translates between the UtmPosition and the bearing and distance supplied.  If successful, the UtmPosition will now contain the new location.</remarks>
		public void Translate(Angle bearing, Distance distance)
		{
			// Each position object is moved in place. Callers holding the same objects see the
			// move, and an object listed twice is moved twice.
			foreach (UtmPosition position in this.InnerList)
			{
				position.Translate(bearing, distance);
			}
		}




		/// <summary>
		/// Calculates the minimum time to travel the total distance of the collection based on a specified speed.
		/// </summary>
		/// <param name="speed">Travel speed.</param>
		/// <returns>Amount of time required to travel the total distance of the collection.</returns>
		public TimeSpan MinimumTime(Speed speed)
		{
			double distance;
			double rate;

			// An empty collection or a single position gives zero distance and so zero time.
			distance = this.TotalDistance.ToMeters().Value;
			rate = speed.ToMetersPerSecond().Value;

			// A TimeSpan tick is 100 ns, so seconds are multiplied by 10,000,000. For example,
			// 1500 m at 5 m/s is 300 s, which is 3,000,000,000 ticks. A zero speed gives infinity,
			// and Convert.ToInt64 throws an OverflowException for it.
			return new TimeSpan(Convert.ToInt64((distance / rate) * TimeSpan.TicksPerSecond));
		}
		/// <summary>
		/// Calculates the minimum speed required to travel the total distance of the collection in a specified amount of time.
		/// </summary>
		/// <param name="time">Amount of time in which to travel the total collection distance.</param>
		/// <returns>Speed required to travel the total distance of the collection in the supplied amount of time.</returns>
		public Speed MinimumSpeed(TimeSpan time)
		{
			double distance;

			distance = this.TotalDistance.ToMeters().Value;

			// A zero TimeSpan gives an infinite speed, or NaN when the distance is also zero. No
			// exception is raised.
			return new Speed(distance / time.TotalSeconds, SpeedUnit.MetersPerSecond);
		}



		/// <summary>
		/// Gets the total distance traveled between all UtmPositions in the collection.
		/// </summary>
		public Distance TotalDistance
		{
			get
			{
				UtmPosition currentPosition = null;

				// The list is copied first, so a change made during the loop does not break the
				// enumeration.
				ArrayList innerCopy = (ArrayList)this.InnerList.Clone();

				try
				{
					double totalDistance = 0;

					// Legs are summed in list order between consecutive positions. For example,
					// legs of 100 m and 250 m total 350 m, and a list with fewer than two
					// positions totals 0.
					foreach (UtmPosition position in innerCopy)
					{
						if (currentPosition == null)
						{
							currentPosition = position;
						}
						else
						{
							totalDistance += currentPosition.DistanceTo(position).ToMeters().Value;
							currentPosition = position;
						}
					}

					return new Distance(totalDistance, DistanceUnit.Meters);

				}
				catch (Exception ex)
				{
					// Any failure while measuring is wrapped in a GpsException.
					throw new GpsException("An error occurred while attempting to calculate the total distance of a UTM position collection.", ex);
				}
			}
		}



		
		/// <summary>
		/// Copies the entire UtmPositionCollection to a compatible one-dimensional array, starting at the specified index of the target array.
		/// </summary>
		/// <param name="array">The one-dimensional Array that is the destination of the elements copied from UtmPositionCollection. The Array must have zero-based indexing.</param>
		/// <param name="index">The zero-based index in array at which copying begins.</param>
		/// <exception cref="System.ArgumentOutOfRangeException">index is less than zero. <p/>-or- <p/>index is equal to or greater than Array.Length.</exception>
		/// <exception cref="System.ArgumentNullException">array is a null reference (Nothing in Visual Basic).</exception>
		/// <exception cref="System.ArgumentOutOfRangeException">index is less than zero.</exception>
		/// <exception cref="System.ArgumentException">index is equal to or greater than the length of array. <p/>-or- <p/>The number of elements in the source ICollection is greater than the available space from index to the end of the destination array.</exception>
		public void CopyTo(UtmPosition[] array, int index) { this.InnerList.CopyTo(array, index); }

		/// <summary>
		/// Determines whether the specified UtmPosition is located in the UtmPositionCollection.
		/// </summary>
		/// <param name="item">UtmPosition to be located in the UtmPositionCollection.</param>
		/// <returns>True if the UtmPosition is found in the UtmPositionCollection; otherwise false.</returns>
		public bool Contains(UtmPosition item) { return this.InnerList.Contains(item); }
		/// <summary>
		/// Searches for the specified UtmPosition and returns the zero-based index of the first occurrence within the list.
		/// </summary>
		/// <param name="value">UtmPosition to locate in the UtmPositionCollection.</param>
		/// <returns>The zero-based index of the UtmPosition, or -1 if it is not found.</returns>
		public int IndexOf(UtmPosition value) { return this.InnerList.IndexOf(value); }
		/// <summary>
		/// Inserts a UtmPosition to the given index in the UtmPositionCollection.
		/// </summary>
		/// <param name="index">The zero-based index at which value should be inserted.</param>
		/// <param name="value">The UtmPosition to insert in the list.</param>
        /// <exception cref="System.ArgumentOutOfRangeException">index is less than zero.<p/>-or- <p/>index is greater than Count of the UtmPositionCollection.</exception>
		public void Insert(int index, UtmPosition value) { this.InnerList.Insert(index, value); }
	}
}
