using System;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Used in conjunction with the combobox in generic lists to allow the storage and recall of a value. A SQL key
    /// for example so the combobox shows a friendly name in the list but the user can recall the
    /// integer.
    /// </summary>
    public class ComboBoxItem
    {
        /// <summary>
        /// Item name
        /// </summary>
        public string Name = "";
        /// <summary>
        /// Item associated value
        /// </summary>
        public int Value = -1;

        /// <summary>
        /// Builds an instance
        /// </summary>
        /// <param name="name">Item name</param>
        /// <param name="val">Item value</param>
        public ComboBoxItem(string name, int val)
        {
            // Name is what the combo box shows through ToString; Value is the key returned by
            // GetSelectedValue.
            Name = name;
            Value = val;
        }

        /// <summary>
        /// Shows the name of the item for a ToString of this class
        /// </summary>
        /// <returns>item name</returns>
        public override string ToString()
        {
            return Name;
        }

        /// <summary>
        /// Sets the currently displayed item for a combobox by its associated Value
        /// </summary>
        /// <param name="box">Reference to the combobox</param>
        /// <param name="value">The value indicating which item will be shown</param>
        public static void PreselectComboBoxItem(ref ComboBox box, int value)
        {
            if(box == null)
                return;

            try
            {
                if (value < 0)
                {
                    box.SelectedIndex = -1;
                    return;
                }
                int found = -1;
                for (int i = 0; i < box.Items.Count; i++)
                {
                    // A non-ComboBoxItem entry throws here, and the catch leaves the selection as
                    // it was.
                    if (((ComboBoxItem)box.Items[i]).Value == value)
                    {
                        found = i;
                    }
                }
                if (found >= 0)
                {
                    box.SelectedIndex = found;
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Sets the currently displayed item for a combobox by its associated Value
        /// </summary>
        /// <param name="box">Reference to the combobox</param>
        /// <param name="value">The value indicating which item will be shown</param>
        public static void PreselectComboBoxItem(ref ComboBox box, string value)
        {
            if (box == null)
                return;

            try
            {
                if (value == null || value.Length == 0)
                {
                    box.SelectedIndex = -1;
                    return;
                }
                int found = -1;
                for (int i = 0; i < box.Items.Count; i++)
                {
                    if (((ComboBoxItem)box.Items[i]).Name.CompareTo(value) == 0)
                    {
                        found = i;
                    }
                }
                if (found >= 0)
                {
                    box.SelectedIndex = found;
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Obtains the value associated with the currently selected item in a combobox
        /// </summary>
        /// <param name="box">Reference to the combobox</param>
        /// <returns>The associated value</returns>
        public static int GetSelectedValue(ref ComboBox box)
        {
            if(box == null)
                return -1;

            if (box.SelectedIndex < 0) 
                return -1;

            try
            {
                return ((ComboBoxItem)box.SelectedItem).Value;
            }
            catch
            { }
            return -1;
        }

        /// <summary>
        /// Obtains the name associated with the currently selected item in a combobox
        /// </summary>
        /// <param name="box">Reference to the combobox</param>
        /// <returns>The associated name string</returns>
        public static string GetSelectedName(ref ComboBox box)
        {
            if (box == null)
                return "";

            if (box.SelectedIndex < 0) 
                return "";

            try
            {
                return ((ComboBoxItem)box.SelectedItem).Name;
            }
            catch
            { }
            return "";
        }
    }
}
