/*
 * Numeric up/down user control built around the float Num dependency property. Num is shown in the
 * textNum box using the format string and an optional Unit. MaxNum and MinNum clamp Num whenever
 * they change. The add and sub buttons step Num by Size within those bounds. Typed text is
 * filtered key by key and is parsed, clamped and committed when the box loses focus. Any change to
 * Num passes through NumCallBack, which redraws the text and raises numChange. A mouse handler
 * that is attached on losing focus and removed on gaining it makes the first click select the
 * whole value.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Multimeter
{
    /// <summary>
    /// TextNum.xaml 的交互逻辑
    /// </summary>
    public partial class TextNum : UserControl, IDisposable
    {
        private bool m_disposed;
        public TextNum()
        {
            InitializeComponent();
            // Setting these runs MaxCallBack and MinCallBack, which clamp Num, starting from the
            // default 0, into the range of -274 to 5000.
            MaxNum = 5000;
            MinNum = -274;

        }
        public delegate void NumChange();//声明委托
        public event NumChange numChange;//声明事件变量
        /// <summary>
        /// Num and Unit share NumCallBack, so a change to either one redraws the text.
        /// </summary>
        public static readonly DependencyProperty NumProperty = DependencyProperty.Register("Num", typeof(float), typeof(TextNum), new UIPropertyMetadata(NumCallBack));//注册依赖属性。
        public float Num
        {
            get { return (float)GetValue(NumProperty); }
            set { SetValue(NumProperty, value); }
        }
        private static void NumCallBack(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue == e.OldValue) return;
            var num = d as TextNum;
            // With a unit the text reads as number, space, unit. numChange is raised only for Num
            // changes and never for Unit changes. A null format gives the default float
            // formatting.
            if (num.Unit == null)
            {
                num.textNum.Text = num.Num.ToString(num.format);
                if (e.Property != TextNum.UnitProperty)
                {
                    if (num.numChange != null)
                        num.numChange();
                }
            }
            else
            {
                num.textNum.Text = num.Num.ToString(num.format) + " " + num.Unit;
                if (e.Property != TextNum.UnitProperty)
                {
                    if (num.numChange != null)
                        num.numChange();
                }
            }

        }
        public static readonly DependencyProperty UnitProperty = DependencyProperty.Register("Unit", typeof(string), typeof(TextNum), new UIPropertyMetadata(NumCallBack));
        public string Unit
        {
            get { return (string)GetValue(UnitProperty); }
            set
            {
                SetValue(UnitProperty, value);

            }
        }
        public static readonly DependencyProperty MaxNumProperty = DependencyProperty.Register("MaxNum", typeof(float), typeof(TextNum), new UIPropertyMetadata(MaxCallBack));
        public float MaxNum
        {
            get { return (float)GetValue(MaxNumProperty); }
            set { SetValue(MaxNumProperty, value); }
        }
        /// <summary>
        /// Lowering MaxNum below the current Num pulls Num down to it. That assignment goes through
        /// NumCallBack, so the text updates and numChange fires.
        /// </summary>
        private static void MaxCallBack(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue == e.OldValue) return;
            var num = d as TextNum;
            if (num.Num > num.MaxNum)
            {
                num.Num = num.MaxNum;
            }
        }
        public static readonly DependencyProperty MinNumProperty = DependencyProperty.Register("MinNum", typeof(float), typeof(TextNum), new UIPropertyMetadata(MinCallBack));
        public float MinNum
        {
            get { return (float)GetValue(MinNumProperty); }
            set { SetValue(MinNumProperty, value); }
        }
        /// <summary>
        /// This mirrors MaxCallBack: raising MinNum above Num pushes Num up to the new minimum.
        /// </summary>
        private static void MinCallBack(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue == e.OldValue) return;
            var num = d as TextNum;
            if (num.Num < num.MinNum)
            {
                num.Num = num.MinNum;
            }
        }


        public static readonly DependencyProperty SizeProperty = DependencyProperty.Register("Size", typeof(float), typeof(TextNum), new UIPropertyMetadata(null));
        public float Size
        {
            get { return (float)GetValue(SizeProperty); }
            set { SetValue(SizeProperty, value); }
        }





        public static readonly DependencyProperty formatProperty = DependencyProperty.Register("format", typeof(string), typeof(TextNum), new UIPropertyMetadata(null));
        public string format
        {
            get { return (string)GetValue(formatProperty); }
            set { SetValue(formatProperty, value); }
        }

        /// <summary>
        /// When the text parses, it is clamped into range first. Text that fails to parse, such as
        /// text carrying the unit suffix, falls back to Num. Example: with Num 4998, Size 5 and
        /// MaxNum 5000, 4998 + 5 = 5003 exceeds the maximum, so Num becomes 5000.
        /// </summary>
        private void btnAdd_Click_1(object sender, RoutedEventArgs e)
        {
            double _num = 0;
            if (double.TryParse(textNum.Text, out _num))
            {
                _num = (float)_num > MaxNum ? MaxNum : (float)_num;
                _num = _num < MinNum ? MinNum : _num;
            }
            else
            {
                _num = Num;
            }

            if ((_num + Size) > MaxNum)
            {
                _num = MaxNum;
            }
            else
            {
                _num += Size;
            }
            Num = (float)_num;
        }

        /// <summary>
        /// This mirrors the add button with the lower bound. Example: with Num -272, Size 5 and
        /// MinNum -274, -277 is below the minimum, so Num becomes -274.
        /// </summary>
        private void btnSub_Click_1(object sender, RoutedEventArgs e)
        {
            double _num = 0;
            if (double.TryParse(textNum.Text, out _num))
            {
                _num = (float)_num > MaxNum ? MaxNum : (float)_num;
                _num = _num < MinNum ? MinNum : _num;
            }
            else
            {
                _num = Num;
            }

            if ((_num - Size) < MinNum)
            {
                _num = MinNum;
            }
            else
            {
                _num -= Size;
            }
            Num = (float)_num;
        }

        private void UserControl_Loaded_1(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Enter moves focus to btnAdd, which fires textNum_LostFocus and commits the typed value.
        /// Only one '.' and one '-' are accepted on either the numpad or the main row. Main-row
        /// keys are refused while only Shift is held, and every other key is swallowed.
        /// </summary>
        private void textNum_KeyDown(object sender, KeyEventArgs e)
        {
            TextBox tb = sender as TextBox;
            if (e.Key == Key.Enter)
            {
                btnAdd.Focus();
                e.Handled = true;
            }
            else if ((e.Key >= Key.NumPad0 && e.Key <= Key.NumPad9) || e.Key == Key.Decimal || e.Key == Key.Subtract)
            {
                if (tb.Text.Contains(".") && e.Key == Key.Decimal)
                {
                    e.Handled = true;
                }
                else if (tb.Text.Contains("-") && e.Key == Key.Subtract)
                {
                    e.Handled = true;
                }
                else
                    e.Handled = false;

            }
            else if ((e.Key >= Key.D0 && e.Key <= Key.D9 || e.Key == Key.OemPeriod || e.Key == Key.OemMinus) && e.KeyboardDevice.Modifiers != ModifierKeys.Shift)
            {
                if (tb.Text.Contains(".") && e.Key == Key.OemPeriod)
                {
                    e.Handled = true;
                }
                else if (tb.Text.Contains("-") && e.Key == Key.OemMinus)
                {
                    e.Handled = true;
                }
                else
                    e.Handled = false;
            }
            else
            {
                e.Handled = true;
            }
        }

        private void textNum_TextChanged(object sender, TextChangedEventArgs e)
        {

        }

        /// <summary>
        /// Re-attaching the mouse handler makes the next click focus the box without placing the
        /// caret. The unit is stripped before parsing, and unparsable text falls back to the
        /// current Num.
        /// </summary>
        private void textNum_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            tb.PreviewMouseDown += new MouseButtonEventHandler(textNum_PreviewMouseDown);
            double _num = 0;
            if (Unit != null)
            {
                textNum.Text = textNum.Text.Replace(Unit, "");
            }

            if (double.TryParse(textNum.Text, out _num))
            {
                _num = (float)_num > MaxNum ? MaxNum : (float)_num;
                _num = _num < MinNum ? MinNum : _num;
            }
            else
            {
                _num = Num;
            }
            // Setting Num redraws the text through NumCallBack and may raise numChange. The next
            // line then writes the final text directly.
            Num = (float)_num;
            tb.Text = Num.ToString(format) + Unit;
        }

        /// <summary>
        /// Removing the mouse handler lets clicks place the caret normally while the box has focus.
        /// Removing a handler that is not attached does nothing.
        /// </summary>
        private void textNum_GotFocus(object sender, RoutedEventArgs e)
        {
            textNum.SelectAll();
            textNum.PreviewMouseDown -= new MouseButtonEventHandler(textNum_PreviewMouseDown);
        }


        /// <summary>
        /// Marking the press handled stops the click from moving the caret and undoing the
        /// SelectAll done in textNum_GotFocus.
        /// </summary>
        private void textNum_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            TextBox tb = sender as TextBox;
            tb.Focus();e.Handled = true;


        }
    

        #region 实现接口 IDisposable
        /// <summary>
        /// Dispose releases no resources. It only sets m_disposed and stops the finalizer from
        /// running.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            System.GC.SuppressFinalize(this);
        }
        protected void Dispose(bool disposing)
        {
            if (!m_disposed)
            {
                if (disposing)
                {
                }
            }
            m_disposed = true;
        }
        ~TextNum()
        {
            this.Dispose(false);
        }
        #endregion

    
    
    
    }
}
