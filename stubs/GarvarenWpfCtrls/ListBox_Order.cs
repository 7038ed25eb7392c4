// Stand-in for the ListBox_Order control of the maker's WPF control library, which can't be had
// here. A plain control with the members the add-in's XAML sets: it lists OrderListAscending,
// shows the buttons marked with the attached Button property beside the list, and the Output and
// DetailsTemplate content below it.
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;

namespace GarvarenWpfCtrls
{
    public class ListBox_Order : UserControl
    {
        public static readonly DependencyProperty OrderListAscendingProperty =
            DependencyProperty.Register("OrderListAscending", typeof(IEnumerable), typeof(ListBox_Order));
        public static readonly DependencyProperty OrderListDescendingProperty =
            DependencyProperty.Register("OrderListDescending", typeof(IEnumerable), typeof(ListBox_Order));
        public static readonly DependencyProperty ButtonProperty =
            DependencyProperty.RegisterAttached("Button", typeof(string), typeof(ListBox_Order));

        public static string GetButton(DependencyObject element) { return (string)element.GetValue(ButtonProperty); }
        public static void SetButton(DependencyObject element, string value) { element.SetValue(ButtonProperty, value); }

        public IEnumerable OrderListAscending
        {
            get { return (IEnumerable)GetValue(OrderListAscendingProperty); }
            set { SetValue(OrderListAscendingProperty, value); }
        }

        public IEnumerable OrderListDescending
        {
            get { return (IEnumerable)GetValue(OrderListDescendingProperty); }
            set { SetValue(OrderListDescendingProperty, value); }
        }

        public Collection<Button> Buttons { get; } = new Collection<Button>();
        public object Output { get; set; }
        public object DetailsTemplate { get; set; }

        public ListBox_Order()
        {
            Loaded += delegate
            {
                ListBox list = new ListBox();
                list.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding("OrderListAscending") { Source = this });
                StackPanel buttons = new StackPanel();
                foreach (Button button in Buttons) buttons.Children.Add(button);
                DockPanel.SetDock(buttons, Dock.Right);
                DockPanel top = new DockPanel();
                top.Children.Add(buttons);
                top.Children.Add(list);
                StackPanel all = new StackPanel();
                all.Children.Add(top);
                all.Children.Add(new ContentControl { Content = Output });
                all.Children.Add(new ContentControl { Content = DetailsTemplate });
                Content = all;
            };
        }
    }
}
