using System;
using System.Windows;

namespace Utils.Controls
{
	/// <summary>The time a time picker had and the one chosen in it.</summary>
	public class TimeSelectedChangedRoutedEventArgs : RoutedEventArgs
	{
		public TimeSpan OldTime { get; }
		public TimeSpan NewTime { get; }

		public TimeSelectedChangedRoutedEventArgs(RoutedEvent routedEvent, TimeSpan oldTime, TimeSpan newTime) : base(routedEvent)
		{
			OldTime = oldTime;
			NewTime = newTime;
		}
	}
}
