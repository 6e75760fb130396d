/*
 * Holds one process-wide service instance that the rest of the code reads through Service. Reading
 * it before anything has set it throws.
 */
using System;

namespace BRIRENEX.Cloud.MyCloudData
{
	public static class MyCloudDataContext
	{
		private static IMyCloudDataService currentService;

		public static IMyCloudDataService Service
		{
			get
			{
				if (currentService != null)
					return currentService;

				throw new Exception("No active myclouddata service");
			}
			internal set
			{
				currentService = value;
			}
		}
	}
}
