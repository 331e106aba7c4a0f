/*
 * Wraps a PasswordBox so its text can be data-bound through the Password dependency property,
 * which binds two-way by default. Typing flows in through PasswordChanged, and bound values flow
 * back to the box through the change callback.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    public sealed class BindablePasswordBox : Decorator
    {
        public static readonly DependencyProperty PasswordProperty = DependencyProperty.Register("Password", typeof(string), 
            typeof(BindablePasswordBox), new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnPasswordPropertyChanged));

        public string Password
        {
            get { return (string) GetValue(PasswordProperty); }
            set { SetValue(PasswordProperty, value); }
        }

        public BindablePasswordBox()
        {
            // The inner box is created once here, and both handlers cast Child back to
            // PasswordBox.
            Child = new PasswordBox();
            ((PasswordBox)Child).PasswordChanged += BindablePasswordBoxPasswordChanged;
        }

        private void BindablePasswordBoxPasswordChanged(object sender, RoutedEventArgs e)
        {
            Password = ((PasswordBox)Child).Password;
        }

        private static void OnPasswordPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs eventArgs)
        {
            var bindable = (BindablePasswordBox) d;
            var passwordBox = (PasswordBox) bindable.Child;
            // A null value is written to the box as an empty string.
            var newPassword = eventArgs.NewValue != null ? eventArgs.NewValue.ToString() : "";
            // Skipping equal text ends the round trip: a keystroke sets Password, and this
            // callback then finds the box already holds that text.
            if (!String.Equals(newPassword, passwordBox.Password))
            {
                passwordBox.Password = newPassword;
            }
        }
    }
}
