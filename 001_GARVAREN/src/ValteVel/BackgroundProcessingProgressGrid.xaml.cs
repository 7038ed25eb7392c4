/*
 * WPF user control that exposes a bindable BackgroundProcessing instance and a cached, lowercased
 * localized "OF" string.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using GARVAREN.Common;

namespace ValteVel
{
    /// <summary>
    /// Interaction logic for BackgroundProcessingProgressGrid.xaml
    /// </summary>
    public partial class BackgroundProcessingProgressGrid : UserControl
    {
        public BackgroundProcessingProgressGrid()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Registering MyBackgroundProcessor as a dependency property lets XAML bind to it; the CLR
        /// property below only wraps GetValue and SetValue.
        /// </summary>
        public static readonly DependencyProperty MyBackgroundProcessorProperty =
            DependencyProperty.Register("MyBackgroundProcessor", typeof(BackgroundProcessing), typeof(BackgroundProcessingProgressGrid));

        public BackgroundProcessing MyBackgroundProcessor
        {
            get { return (BackgroundProcessing)GetValue(MyBackgroundProcessorProperty); }
            set { SetValue(MyBackgroundProcessorProperty, value); }
        }

        private string localOf;
        public string LocalOf
        {
            get
            {
                // The lookup runs once and its result is cached, but an empty localized value
                // fails this check, so in that case the lookup repeats on every read.
                if (string.IsNullOrEmpty(localOf))
                {
                    localOf = SharedCode.Localizer.GetLocalizedValueForThisApplication("OF").ToLower();
                }
                return localOf;
            }
        }
    }
}
