/*
 * Shows a title and a message on a general page. The parameterless constructor reads them from the
 * static fields, so those must be set before construction. The two-argument form also shows a
 * Finish button.
 */
using GarmeVik.BaseClasses;
using GarmeVik.Pages;
using GarmeVik.Resources;
using System;
using System.Windows;

namespace GarmeVik.ViewModels
{
    public class MiscVM : BasePageViewModel
    {
        public static string StaticTitle = Translations.Misc;
        public static string StaticMessage = Translations.Message;

        public MiscVM()
        {
            Title = StaticTitle;
            Message = StaticMessage;
        }
        public MiscVM(string title, string message)
        {
            Title = title;
            Message = message;
            CancelText =  Translations.Finish;
            _cancelVisible = Visibility.Visible;
        }

        protected override bool CanCancelExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Finish ends the process with exit code -1 from whatever page state it is in.
        /// </summary>
        protected override void ExecuteCancel(object parameter)
        {
            Environment.Exit(-1);
        }

      

        private string _message = "";
        public string Message
        {
            get => _message;
            set => SetField(ref _message, value);
        }
    }
}
