using System.Windows;

namespace LFE_Sample
{
	public partial class App : Application
	{
	}
}
