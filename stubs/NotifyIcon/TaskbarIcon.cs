// Stand-in for the WPF taskbar icon of the package Hardcodet.NotifyIcon.Wpf, which NuGet does not
// serve here. It keeps only what 003 uses: the icon, the inherited context menu and visibility,
// a custom balloon shown in a WPF Popup with its showing and closing events and close timer, and
// Dispose.
// It puts no icon into the Windows notification area, which is the host's.
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using System.Windows.Threading;

[assembly: XmlnsDefinition("http://www.hardcodet.net/taskbar", "Hardcodet.Wpf.TaskbarNotification")]

namespace Hardcodet.Wpf.TaskbarNotification
{
    public class TaskbarIcon : FrameworkElement, IDisposable
    {
        public static readonly RoutedEvent BalloonShowingEvent = EventManager.RegisterRoutedEvent(
            "BalloonShowing", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TaskbarIcon));

        /// <summary>
        /// Raised on the balloon before it closes; a handler that marks it handled keeps the
        /// balloon open and closes it itself.
        /// </summary>
        public static readonly RoutedEvent BalloonClosingEvent = EventManager.RegisterRoutedEvent(
            "BalloonClosing", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TaskbarIcon));

        private static readonly DependencyProperty ParentTaskbarIconProperty = DependencyProperty.RegisterAttached(
            "ParentTaskbarIcon", typeof(TaskbarIcon), typeof(TaskbarIcon));

        private Popup _balloon;
        private DispatcherTimer _closeTimer;

        public Icon Icon { get; set; }

        public static TaskbarIcon GetParentTaskbarIcon(DependencyObject element)
        {
            return (TaskbarIcon)element.GetValue(ParentTaskbarIconProperty);
        }

        public static void AddBalloonClosingHandler(DependencyObject element, RoutedEventHandler handler)
        {
            ((UIElement)element).AddHandler(BalloonClosingEvent, handler);
        }

        /// <summary>
        /// Shows the balloon at the bottom right of the work area. With a timeout in milliseconds
        /// it closes by itself after that time; without one it stays until it is closed.
        /// </summary>
        public void ShowCustomBalloon(UIElement balloon, PopupAnimation animation, int? timeout)
        {
            CloseBalloon();
            balloon.SetValue(ParentTaskbarIconProperty, this);
            _balloon = new Popup
            {
                Child = balloon,
                PopupAnimation = animation,
                AllowsTransparency = true,
                StaysOpen = true,
                Placement = PlacementMode.AbsolutePoint,
                HorizontalOffset = SystemParameters.WorkArea.Right,
                VerticalOffset = SystemParameters.WorkArea.Bottom,
                IsOpen = true
            };
            balloon.RaiseEvent(new RoutedEventArgs(BalloonShowingEvent, this));

            if (timeout == null) return;
            _closeTimer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(timeout.Value) };
            _closeTimer.Tick += (sender, e) => CloseBalloon();
            _closeTimer.Start();
        }

        public void CloseBalloon()
        {
            _closeTimer?.Stop();
            _closeTimer = null;
            if (_balloon == null) return;

            var closing = new RoutedEventArgs(BalloonClosingEvent, this);
            _balloon.Child.RaiseEvent(closing);
            if (!closing.Handled) _balloon.IsOpen = false;
            _balloon = null;
        }

        /// <summary>
        /// Closes the balloon and frees the icon.
        /// </summary>
        public void Dispose()
        {
            CloseBalloon();
            Icon?.Dispose();
        }

        /// <summary>
        /// Starts the close countdown again, e.g. while the mouse is over the balloon.
        /// </summary>
        public void ResetBalloonCloseTimer()
        {
            if (_closeTimer == null) return;
            _closeTimer.Stop();
            _closeTimer.Start();
        }
    }
}
