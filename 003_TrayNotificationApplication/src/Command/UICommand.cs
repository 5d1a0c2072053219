/*
 * Wraps an Action as a WPF ICommand so a menu item can run it. CanExecute always returns true, and
 * Execute ignores its parameter.
 */
using System;
using System.Windows.Input;

namespace TrayNotificationApplication.Command
{
    public class UICommand : ICommand
    {
        Action actionToExecute;

        public UICommand(Action action)
        {
            actionToExecute = action;
        }

        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            actionToExecute();
        }
    }
}
