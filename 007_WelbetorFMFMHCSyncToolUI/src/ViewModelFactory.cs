/*
 * Maps a ViewType to its layout view model, passing the same data and window method to each
 * constructor. Any other ViewType leaves the result null, so callers get null back for view types
 * not listed.
 */
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncTool.UI
{
    class ViewModelFactory
    {
        public ViewModelFactory()
        {
        }

        public LayoutContentViewModel CreateViewModel(IFMHCSyncData _data,
                        ViewType _viewType, WindowMethod _windowMethod)
        {
            LayoutContentViewModel viewModel = null;
            switch (_viewType)
            {
                case ViewType.DCFDataView:
                    viewModel = new View.DataSelectingDCFViewModel(_data, _windowMethod);
                    break;
                // SelectedDCFDataView maps to the database variant of the selected-data view
                // model, while the export view has its own type.
                case ViewType.SelectedDCFDataView:
                    viewModel = new View.SelectedDCFDataForDBViewModel(_data, _windowMethod);
                    break;
                case ViewType.SelectedDCFDataForExportView:
                    viewModel = new View.SelectedDCFDataForExportViewModel(_data, _windowMethod);
                    break;
                default:
                    break;
            }
            return viewModel;
        }

    }
}
