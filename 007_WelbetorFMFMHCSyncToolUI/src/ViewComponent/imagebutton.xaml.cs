/*
 * A reusable button that shows an image and runs a command, bound to ImageButtonViewModel. The
 * view model loads the image from a relative URI once, in its constructor. It raises change
 * notifications so the command, image and enabled state can be replaced later.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    public partial class ImageButton : UserControl
    {
        public ImageButton()
        {
            InitializeComponent();
        }
    }
    public class ImageButtonViewModel : ViewModelBase
    {
        private FuncCommand m_clickCommand;
        public FuncCommand OnClickCommand
        {
            get { return m_clickCommand; }
            set { m_clickCommand = value;
            OnPropertcyChanged("OnClickCommand");}
        }
        private BitmapImage m_imageSource;
        public BitmapImage ImageSource
        {
            get { return m_imageSource; }
            set
            {
                m_imageSource = value;
                OnPropertcyChanged("ImageSource");
            }
        }
        private bool m_isEnabled;
        public bool IsEnabled
        {
            get { return m_isEnabled; }
            set { m_isEnabled = value;
            OnPropertcyChanged("IsEnabled");
            }
        }
        /// <summary>
        /// IsEnabled is not set here, so it starts as false.
        /// </summary>
        public ImageButtonViewModel(FuncCommand _onClickCommand, string _source)
        {
            OnClickCommand = _onClickCommand;
            // BitmapImage accepts UriSource only between BeginInit and EndInit, and EndInit starts
            // loading from that source.
            BitmapImage im = new BitmapImage();
            im.BeginInit();
            // _source must be a relative URI; an absolute one makes the Uri constructor throw.
            im.UriSource = new Uri(_source, UriKind.Relative);
            im.EndInit();
            ImageSource = im;
        }
    }
}
