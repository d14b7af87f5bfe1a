using System.Windows;

namespace MDT_Config
{
    public partial class App : Application
    {
    }
}
