// Stand-in for the SimpleLoading busy indicator of the darkside WPF control library, which can't
// be had here. A plain control with the members the add-in's XAML sets: it shows its Message.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.indigorose.com/darkside/wpf", "DarkSideWpf")]

namespace DarkSideWpf
{
    public class SimpleLoading : UserControl
    {
        public static readonly DependencyProperty MessageProperty =
            DependencyProperty.Register("Message", typeof(string), typeof(SimpleLoading));

        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        public int NumEllipses { get; set; }
        public string Consumer { get; set; }

        public SimpleLoading()
        {
            TextBlock text = new TextBlock { HorizontalAlignment = HorizontalAlignment.Center };
            text.SetBinding(TextBlock.TextProperty, new System.Windows.Data.Binding("Message") { Source = this });
            Content = text;
        }
    }
}
