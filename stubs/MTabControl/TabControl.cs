// Stand-in for the MTabControl library (assembly MTabControl, namespace MControls), which can't
// be had. Only the members the meter client calls: a WPF TabControl whose TabItems carry a Value
// and an AllowDelete flag. A tab with AllowDelete can be closed by the user from its header
// (right-click > Close, or a middle click); a tab without it cannot.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace MControls
{
    public class TabControl : System.Windows.Controls.TabControl
    {
    }

    public class TabItem : System.Windows.Controls.TabItem
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(object), typeof(TabItem));

        public static readonly DependencyProperty AllowDeleteProperty =
            DependencyProperty.Register("AllowDelete", typeof(bool), typeof(TabItem),
                new PropertyMetadata(true, (d, e) => ((TabItem)d).UpdateMenu()));

        public TabItem()
        {
            UpdateMenu();
        }

        /// <summary>What the tab stands for, e.g. the file name of the sheet it shows.</summary>
        public object Value
        {
            get { return GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        /// <summary>Whether the user may close this tab.</summary>
        public bool AllowDelete
        {
            get { return (bool)GetValue(AllowDeleteProperty); }
            set { SetValue(AllowDeleteProperty, value); }
        }

        /// <summary>Removes the tab from its TabControl, if deleting is allowed.</summary>
        public void Delete()
        {
            var owner = ItemsControl.ItemsControlFromItemContainer(this);
            if (AllowDelete && owner != null)
                owner.Items.Remove(this);
        }

        protected override void OnMouseUp(MouseButtonEventArgs e)
        {
            base.OnMouseUp(e);
            if (e.ChangedButton == MouseButton.Middle)
                Delete();
        }

        private void UpdateMenu()
        {
            if (!AllowDelete)
            {
                ContextMenu = null;
                return;
            }
            var close = new MenuItem { Header = ApplicationCommands.Close.Text };
            close.Click += (s, e) => Delete();
            ContextMenu = new ContextMenu();
            ContextMenu.Items.Add(close);
        }
    }
}
