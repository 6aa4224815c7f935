/*
 * An entry control that reads the software-keyboard setting from the settings service at
 * construction. It exposes a bindable numeric flag and two assignable actions for keyboard show
 * and hide requests.
 */
using System;
using Xamarin.Forms;
using belnetor.Mde.Next.Data.Services;
using Microsoft.Extensions.DependencyInjection;

namespace belnetor.Mde.Next.Controls
{
    public class MdeEntry : Entry
    {
        public bool UseSoftwareKeyboard { get; set; }
        public Action ShowKeyboardRequest;
        public Action HideKeyboardRequest;

        /// <summary>
        /// Defaults to false and binds two-way, so a change made on the control flows back to the
        /// bound source.
        /// </summary>
        public static BindableProperty IsNummericProperty = BindableProperty.Create("IsNummeric", typeof(bool), typeof(MdeEntry), false, BindingMode.TwoWay);
        public bool IsNummeric
        {
            get { return (bool)this.GetValue(IsNummericProperty); }
            set { this.SetValue(IsNummericProperty, value); }
        }
        public MdeEntry()
        {
            UseSoftwareKeyboard = Startup.ServiceProvider.GetService<ISettingsService>().UseSoftwareKeyboard;
        }
    }
}
