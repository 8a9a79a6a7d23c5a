namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
	using System;

	public class RequestStatistic
	{
		/// <summary>
		/// Gets or sets the time when the request was submitted.
		/// </summary>
		public DateTime SubmittedTime { get; set; }
		/// <summary>
		/// Gets or sets the request start time.
		/// </summary>
		public DateTime StartExecutionTime { get; set; }
		/// <summary>
		/// Gets request ececuting time.
		/// </summary>
		public TimeSpan ExecutionTime { get; set; }
        /// <summary>
        /// The default constructor for RequestStatistic
        /// </summary>
        public RequestStatistic()
        {
            SubmittedTime = DateTime.Now;
            // MinValue marks a timer that has not been started; StopTimer then leaves
            // ExecutionTime at zero.
            StartExecutionTime = DateTime.MinValue;
            ExecutionTime = TimeSpan.Zero;
        }
		/// <summary>
		/// Start counting execution time.
		/// </summary>
		internal void StartTimer()
		{
			this.StartExecutionTime = DateTime.Now;
			// Restarting discards any earlier measured time.
			this.ExecutionTime = TimeSpan.Zero;
		}
		/// <summary>
		/// Stop counting execution time.
		/// </summary>
		internal void StopTimer()
		{
			if (this.StartExecutionTime == DateTime.MinValue)
				return;
			// Wall-clock DateTime.Now, so a clock change while timing skews or even negates the
			// result.
			this.ExecutionTime = DateTime.Now - this.StartExecutionTime;
		}
	}
}
