using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using Hardcodet.Wpf.TaskbarNotification;

namespace TrayNotificationApplication
{
    public partial class Popup
    {
        public static readonly DependencyProperty StatusesProperty = DependencyProperty.Register("Statuses", typeof(ObservableCollection<ApplicationStatus>), typeof(Popup), new PropertyMetadata(null));


        public static readonly DependencyProperty ApplicationNameContentProperty = DependencyProperty.Register(
            "ApplicationNameContent", typeof(string), typeof(Popup),
            new FrameworkPropertyMetadata(""));

        public static readonly DependencyProperty ApplicationNameTitleProperty = DependencyProperty.Register(
            "ApplicationNameTitle", typeof(string), typeof(Popup),
            new FrameworkPropertyMetadata(""));

        public ObservableCollection<ApplicationStatus> Statuses
        {
            get => (ObservableCollection<ApplicationStatus>)GetValue(StatusesProperty);
            set => SetValue(StatusesProperty, value);
        }

        public string ApplicationNameContent
        {
            get => (string)GetValue(ApplicationNameContentProperty);
            set => SetValue(ApplicationNameContentProperty, value);
        }

        public string ApplicationNameTitle
        {
            get => (string)GetValue(ApplicationNameTitleProperty);
            set => SetValue(ApplicationNameTitleProperty, value);
        }

        private bool _isClosing;

        public Popup(List<ApplicationStatus> statuses)
        {
            InitializeComponent();

            TaskbarIcon.AddBalloonClosingHandler(this, OnBalloonClosing);
            Statuses = new ObservableCollection<ApplicationStatus>(statuses);
            DataContext = this;


            SetData();
        }

        /// <summary>
        /// By subscribing to the <see cref="TaskbarIcon.BalloonClosingEvent"/>
        /// and setting the "Handled" property to true, we suppress the popup
        /// from being closed in case we click on the body of the control.
        /// </summary>
        private void OnBalloonClosing(object sender, RoutedEventArgs e)
        {
            // Marking the event handled keeps the balloon open so the FadeOut storyboard can
            // finish; OnFadeOutCompleted then closes it.
            e.Handled = true; //suppresses popup from closing
            // Blocks grid_MouseEnter from resetting the close timer once fading out has begun.
            _isClosing = true;
        }

        /// <summary>
        /// Resolves the <see cref="TaskbarIcon"/> that displayed
        /// the balloon and requests a close action.
        /// </summary>
        private void imgClose_MouseDown(object sender, MouseButtonEventArgs e)
        {
            ClosePopup();
        }


        /// <summary>
        /// If the user hovers over the popup, we want to stop the automatic closure.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void grid_MouseEnter(object sender, MouseEventArgs e)
        {
            // don't kill popup when the popup itself is closing (fade-out animation) is in progress
            if (_isClosing) return;

            // stop pending close actions
            var taskbarIcon = TaskbarIcon.GetParentTaskbarIcon(this);
            // Hovering restarts the balloon's auto-close countdown.
            taskbarIcon.ResetBalloonCloseTimer();
        }

        /// <summary>
        /// Closes the popup once the fade-out animation completed.
        /// The animation was triggered in XAML through the attached
        /// BalloonClosing event.
        /// </summary>
        private void OnFadeOutCompleted(object sender, EventArgs e)
        {
            ((System.Windows.Controls.Primitives.Popup)Parent).IsOpen = false;
        }


        /// <summary>
        /// Resolves the TaskbarIcon that displayed
        /// the balloon and requests a close action.
        /// </summary>
        private void ClosePopup()
        {
            var taskbarIcon = TaskbarIcon.GetParentTaskbarIcon(this);
            taskbarIcon.CloseBalloon();
            // Closing a popup also counts down the active popups and may end the tool.
            Program.CloseApplication();
        }

        private void SetData()
        {
            // One entry shows its own name as the title; several show a count, e.g. 3 gives
            // "Aplikacje (3)".
            string appName = Statuses.Count == 1 ? Statuses[0].ApplicationName : $"Aplikacje ({Statuses.Count})";

            ApplicationNameTitle = ApplicationNameContent = appName;
        }

        private void textRun_MouseDown(object sender, MouseButtonEventArgs e)
        {
            var run = (Run)sender;

            try
            {
                var applicationStatus = run.DataContext as ApplicationStatus;
                var arg = applicationStatus?.RunArg;
                // "-0" marks a module entry and is launched with no argument.
                if (arg == "-0") arg = "";
                // A failure to start the program is reported, and the popup still closes below.
                System.Diagnostics.Process.Start(ClientConfiguration.DesktopProgramsSettings.ProgramNames[applicationStatus.ApplicationName], arg);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Nie można uruchomić programu: " + ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error);
            }

            // Runs whether or not the launch succeeded.
            ClosePopup();
        }
    }
}
