using System;
using System.Collections.Generic;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    /// <summary>
    /// Class of Search text box that user can type text that what user want to find the items.
    /// </summary>
    public class SearchViewComponentViewModel : ViewModelBase
    {
        #region Private

        /// <summary>
        /// User setting value.
        /// </summary>
        private UserOperation m_userOperation;

        /// <summary>
        /// List of search category.
        /// </summary>
        private List<string> m_searchCategory;

        /// <summary>
        /// Search category index.
        /// </summary>
        private int m_searchIndex;

        /// <summary>
        /// Search word.
        /// </summary>
        private string m_searchWord;

        /// <summary>
        /// Search button.
        /// </summary>
        private ImageButtonViewModel m_searchButton;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="SearchViewComponentViewModel"/> class.
        /// </summary>
        /// <param name="_searchCategory">the List of string that use for search category.</param>
        /// <param name="_onSearchAction">Callback method when search word is typed.</param>
        public SearchViewComponentViewModel(List<string> _searchCategory, Action<int, string> _onSearchAction)
        {
            // User config
            this.m_userOperation = UserOperation.GetInstance();

            // search category
            this.m_searchCategory = new List<string>();
            // Copies the items so that later changes to the caller's list do not change the combo
            // box. A null list throws here.
            foreach (string value in _searchCategory)
            {
                this.m_searchCategory.Add(value);
            }

            // A stored index outside 0 to Count-1 falls back to 0. For example, 5 with 3
            // categories becomes 0, and an empty list also gives 0.
            if (0 <= this.m_userOperation.SearchIndex && this.m_userOperation.SearchIndex < this.m_searchCategory.Count)
            {
                this.m_searchIndex = this.m_userOperation.SearchIndex;
            }
            else
            {
                this.m_searchIndex = 0;
            }

            // A null stored word is turned into an empty string so the text box never binds to
            // null.
            if (this.m_userOperation.SearchWord != null)
            {
                this.m_searchWord = this.m_userOperation.SearchWord;
            }
            else
            {
                this.m_searchWord = "";
            }

            // search OnClick
            this.SearchButton =
                new ImageButtonViewModel(
                    new FuncCommand(
                        param =>
                        {
                            // Reads the current category and word when clicked, not the values
                            // from construction time.
                            _onSearchAction.Invoke(this.SearchCategoryIndex, this.SearchWord);
                        },
                        param => true),
                    "../Picture/12_056_24_en.png");
            this.SearchButton.IsEnabled = true;
        }
        #endregion

        #region Property

        /// <summary>
        /// Gets or sets search category.
        /// </summary>
        public List<string> SearchCategories
        {
            get
            {
                return this.m_searchCategory;
            }

            set
            {
                this.m_searchCategory = value;
                this.OnPropertcyChanged("SearchCategories");
            }
        }

        /// <summary>
        /// Gets or sets index of selected search category.
        /// </summary>
        public int SearchCategoryIndex
        {
            get
            {
                return this.m_searchIndex;
            }

            set
            {
                this.m_searchIndex = value;
                this.OnPropertcyChanged("SearchCategoryIndex");
                // Choosing the first category runs the search at once. The constructor sets the
                // field directly, so no search runs during construction, and the null check covers
                // any call made before SearchButton is assigned.
                if (this.m_searchIndex == 0 && this.SearchButton != null)
                {
                    this.SearchButton.OnClickCommand.Execute(null);
                }
            }
        }

        /// <summary>
        /// Gets or sets search word.
        /// </summary>
        public string SearchWord
        {
            get
            {
                return this.m_searchWord;
            }

            set
            {
                this.m_searchWord = value;
                this.OnPropertcyChanged("SearchWord");
            }
        }

        /// <summary>
        ///  Gets or sets SearchButton instance of ImageButtonViewModel.
        /// </summary>
        public ImageButtonViewModel SearchButton
        {
            get
            {
                return this.m_searchButton;
            }

            set
            {
                this.m_searchButton = value;
                this.OnPropertcyChanged("SearchButton");
            }
        }
        #endregion
    }
}
