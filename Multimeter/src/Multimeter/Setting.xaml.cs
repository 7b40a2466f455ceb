/*
 * Settings window for sampling: the sampling rate (minutes and seconds), the sampling duration
 * (hours and minutes) and a two-way sampling mode are read from xmlConfig when the window is built
 * and written back in its closing handler, together with the application's product version. The
 * two text box handlers keep the boxes numeric. One blocks non-digit keys and the other rewrites
 * the text to a plain number below 60. Once the window is loaded, it also stops both boxes of a
 * pair from being zero at once.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Security.Cryptography;
using System.Management;
using System.Text.RegularExpressions;

namespace Multimeter
{
    /// <summary>
    /// Setting.xaml 的交互逻辑
    /// </summary>
    public partial class Setting : Window
    {
       public Setting()
        {
            InitializeComponent();
            // Filled before the window is loaded, so TextBox_TextChanged does not cross-check a
            // pair while its other box is still empty.
            Window_Loaded(this, null);
        }

        private void lblTile_MouseDown_1(object sender, MouseButtonEventArgs e)
        {
            this.DragMove();
        }

        private void btnSetClose_Click(object sender, RoutedEventArgs e)
        {           
            this.Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            xmlConfig xmlCon = new xmlConfig();
            txtSampleMin.Text = xmlCon.ReadConfig("SamplingRateMin");
            txtSampleSec.Text = xmlCon.ReadConfig("SamplingRateSec");
            txtDurationH.Text = xmlCon.ReadConfig("SamplingTimeH");
            txtDurationMin.Text = xmlCon.ReadConfig("SamplingTimeMin");
            // int.Parse throws if the stored mode is not a number. A value other than 0 or 1
            // leaves both buttons as the XAML set them.
            int iSamplingMode = int.Parse(xmlCon.ReadConfig("SamplingMode"));
            switch (iSamplingMode)
            {
                case 0:
                    btnSampleMode1.IsChecked = true;
                    break;
                case 1:
                    btnSampleMode2.IsChecked = true;
                    break;
            }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            xmlConfig xmlCon = new xmlConfig();
            xmlCon.WriteConfig("SamplingRateMin", txtSampleMin.Text);
            xmlCon.WriteConfig("SamplingRateSec", txtSampleSec.Text);
            xmlCon.WriteConfig("SamplingTimeH", txtDurationH.Text);
            xmlCon.WriteConfig("SamplingTimeMin", txtDurationMin.Text);
            // The version comes from the Windows Forms Application class, so it is saved alongside
            // the sampling values each time the window closes.
            string sVersion = System.Windows.Forms.Application.ProductVersion;
            xmlCon.WriteConfig("Version", sVersion);
            // IsChecked is a nullable bool. Any state other than true, null included, is saved as
            // mode 1.
            if (btnSampleMode1.IsChecked == true)
            {
                xmlCon.WriteConfig("SamplingMode", "0");
            }
            else
            {
                xmlCon.WriteConfig("SamplingMode", "1");
            }

        }

        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox textBox = sender as TextBox;
            // Non-digits are stripped and an empty box becomes "0". Parsing and printing back
            // drops leading zeros, so "007" becomes "7".
            textBox.Text = Regex.Replace(textBox.Text, "[^0-9]", "");
            if (textBox.Text == "") textBox.Text = "0";
            int i = int.Parse(textBox.Text);
            textBox.Text = i.ToString();

            // A value above 59 loses its last typed digit. For example, "75" parses to 75 and is
            // cut to "7", and "123" is cut to "12".
            if (i > 59)
            {
                textBox.Text = textBox.Text.Substring(0, textBox.Text.Length - 1);
            }
            if (i == 0)
            {
                // This check runs only after load, because the constructor fills the boxes one at
                // a time and an early check would read a partner box that is still empty.
                if (this.IsLoaded)
                {
                    // The duration is kept at one minute or more. If either duration box drops to
                    // 0 while the other is 0 too, the minutes box is set to 1. The sampling pair
                    // below works the same way, forcing seconds to 1.
                    if ((textBox.Name == txtDurationMin.Name || textBox.Name == txtDurationH.Name) && int.Parse(txtDurationH.Text) == 0 && int.Parse(txtDurationMin.Text) == 0)
                    {
                        txtDurationMin.Text = "1";
                    }
                    if ((textBox.Name == txtSampleSec.Name || textBox.Name == txtSampleMin.Name) && int.Parse(txtSampleMin.Text) == 0 && int.Parse(txtSampleSec.Text) == 0)
                    {
                        txtSampleSec.Text = "1";
                    }
                }
            }
            // Rewriting Text moves the caret, so it is put back at the end for continued typing.
            textBox.SelectionStart = textBox.Text.Length;


        }



        private void TextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Only unmodified digit keys, Backspace and the left and right arrows get through.
            // Shift+digit symbols, Delete, Tab and every other key are swallowed.
            if ((e.Key >= Key.D0 && e.Key <= Key.D9)
              || (e.Key >= Key.NumPad0 && e.Key <= Key.NumPad9)
              || e.Key == Key.Back || e.Key == Key.Left || e.Key == Key.Right)
            {
                if (e.KeyboardDevice.Modifiers != ModifierKeys.None)
                {
                    e.Handled = true;
                }
            }
            else
            {
                e.Handled = true;
            }

        }

    }
}
