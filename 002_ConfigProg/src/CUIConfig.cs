/*
 * Keeps per-screen display preferences, a sort column with direction and an autocomplete mode,
 * each keyed by a UIElement value. CUIConfig creates one empty store of each kind, and both stores
 * work the same way. The first MGetFor call for an element records the default it is given, and
 * every later read returns that recorded value. Only autocomplete modes can be replaced
 * afterwards, through MSetFor. Sort orders change only by mutating the CSortBy object that MGetFor
 * returns.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace ConfigProg
{
    public class CUIConfig
    {
        public enum UIElement
        {
            Pop3Accounts,
            Recipients
        };

        public CUIConfig()
        {
            PSortOrders = new CSortOrders();
            PAutoCompleteModes = new CAutoCompleteModes();
        }

        public CSortOrders PSortOrders { get; private set; }

        public CAutoCompleteModes PAutoCompleteModes { get; private set; }
    }

    public class CSortBy
    {
        public CSortBy(string strColumn, SortOrder sortOrder)
        {
            PColumn = strColumn;
            PSortOrder = sortOrder;
        }

        public string PColumn { get; set; }

        public SortOrder PSortOrder { get; set; }
    }

    public class CSortOrders
    {
        private Dictionary<CUIConfig.UIElement, CSortBy> mSortSorders = new Dictionary<CUIConfig.UIElement, CSortBy>();

        /// <summary>
        /// The first call for an element stores sortbyDefault itself, not a copy, so later calls
        /// return that same object and ignore their own default argument. Setting PColumn or
        /// PSortOrder on the returned object therefore changes the stored entry.
        /// </summary>
        public CSortBy MGetFor(CUIConfig.UIElement uiElement, CSortBy sortbyDefault)
        {
            if (!mSortSorders.ContainsKey(uiElement))
            {
                mSortSorders.Add(uiElement, sortbyDefault);
            }
            return mSortSorders[uiElement];
        }
    }

    public class CAutoCompleteModes
    {
        public enum AutocompleteMode
        {
            None,
            DirectorySmtpAddresses,
            ExistingSmtpAddresses
        };

        private Dictionary<CUIConfig.UIElement, AutocompleteMode> mAutoCompleteModes = new Dictionary<CUIConfig.UIElement, AutocompleteMode>();

        /// <summary>
        /// The first call wins. For example, MGetFor(Recipients, None) followed by
        /// MGetFor(Recipients, ExistingSmtpAddresses) returns None both times, unless MSetFor ran
        /// in between.
        /// </summary>
        public AutocompleteMode MGetFor(CUIConfig.UIElement uiElement, AutocompleteMode defaultMode)
        {
            if (!mAutoCompleteModes.ContainsKey(uiElement))
            {
                mAutoCompleteModes.Add(uiElement, defaultMode);
            }
            return mAutoCompleteModes[uiElement];
        }

        /// <summary>
        /// Always replaces the value, including a default that MGetFor recorded earlier.
        /// </summary>
        public void MSetFor(CUIConfig.UIElement uiElement, AutocompleteMode thisMode)
        {
            if (mAutoCompleteModes.ContainsKey(uiElement))
            {
                mAutoCompleteModes[uiElement] = thisMode;
            }
            else
            {
                mAutoCompleteModes.Add(uiElement, thisMode);
            }
        }
    }
}
