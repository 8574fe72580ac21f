/*
 * Adds an average nightly sleep figure to person, set through the three-argument constructor or
 * the AvgHoursSleepPerNight property.
 */
namespace People
{
	public class Programmer : person
	{
		private int _avgHoursSleepPerNight;

		/// <summary>
		/// The sleep figure stays 0, the int default, until the property is set.
		/// </summary>
		public Programmer() { }
		public Programmer(string firstName, string lastName) : base(firstName, lastName)
		{
		}

		public Programmer(string firstName, string lastName, int hoursSleep) : base(firstName, lastName)
		{
			this._avgHoursSleepPerNight = hoursSleep;
		}

		public int AvgHoursSleepPerNight
		{
			get { return _avgHoursSleepPerNight; }
			set { _avgHoursSleepPerNight = value; }
		}
	}
}
