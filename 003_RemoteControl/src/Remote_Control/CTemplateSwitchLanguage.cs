/*
 * Supplies the language choices for a ComboBox. Each item pairs a language ID with its localized
 * display name. The combo box shows the name, while the selected item still carries the ID.
 */
using System.Windows.Forms;

using TalneFen;
using GenUtilC;

namespace Remote_Control {
    public class CTemplateSwitchLanguage
    {
        /// <summary>
        /// This must match the PDisplayName property name, because the ComboBox looks up each
        /// item's display text by this string. If they differ, items fall back to showing their
        /// ToString result.
        /// </summary>
        const string DISPLAYMEMBER   = "PDisplayName";
        public CTemplateSwitchLanguage(CConfig.LangID enuLangID, 
                                       string         strDisplayName)
        {
            PLangID      = enuLangID;
            PDisplayName = strDisplayName;
        }
        public CConfig.LangID PLangID
        {
            get;
            set;
        }
        public string PDisplayName
        {
            get;
            set;
        }

        /// <summary>
        /// The combo box is cleared first, so repeated calls leave exactly three entries, in
        /// English, French, German order.
        /// </summary>
        public static void AddItemsToCombobox(ComboBox cmb)
        {
            // Clear the combobox
            cmb.Items.Clear();

            cmb.DisplayMember = DISPLAYMEMBER;

            // Add the available languages
            // Put a CTemplateSwitchLanguage object in the combo box
            cmb.Items.Add(new CTemplateSwitchLanguage(CConfig.LangID.English, 
                                                      Remote_Control.Properties.Resources.GEN_English
                                                      )
                          );
            cmb.Items.Add(new CTemplateSwitchLanguage(CConfig.LangID.French, 
                                                      Remote_Control.Properties.Resources.GEN_French
                                                      )
                          );
            cmb.Items.Add(new CTemplateSwitchLanguage(CConfig.LangID.German, 
                                                      Remote_Control.Properties.Resources.GEN_German
                                                      )
                          );
        }
    }
}
