namespace Terra_Stripe
{
    using System;
    using System.Collections.Generic;
    using System.IO;

    /// <summary>
    /// A class that represents a Simple Setting Storage System, or SSSS.
    /// </summary>
    internal class SSSS
    {
        /// <summary>
        /// A <see cref="Dictionary{TKey, TValue}"/> holding the settings.
        /// </summary>
        private Dictionary<string, string> settings;

        /// <summary>
        /// Initializes a new instance of the <see cref="SSSS"/> class.
        /// </summary>
        /// <param name="filename">The file that contains the settings.</param>
        /// <param name="defaultKeys">The keys of the settings.</param>
        /// <param name="defaultValues">The values of the settings.</param>
        public SSSS(string filename, string[] defaultKeys, string[] defaultValues)
        {
            // Defaults pair up by index, so both arrays must have the same length.
            if (defaultKeys.Length != defaultValues.Length)
            {
                throw new Exception();
            }

            settings = new Dictionary<string, string>();
            if (File.Exists(filename))
            {
                string[] rows = File.ReadAllLines(filename);
                int index;
                string key;
                string setting;
                foreach (string row in rows)
                {
                    // Only the first '=' splits a row, so a value may itself contain '='. Rows
                    // without one are ignored.
                    index = row.IndexOf('=');
                    if (index != -1)
                    {
                        key = row.Substring(0, index).Trim();
                        setting = row.Substring(index + 1).Trim();
                        // A row whose key or value is empty after trimming is skipped, so the
                        // default applies to that key instead.
                        if (key != string.Empty && setting != string.Empty)
                        {
                            // A key repeated in the file makes Add throw.
                            settings.Add(key, setting);
                        }
                    }
                }
            }

            int i;
            // Defaults fill only the keys the file did not supply, so file values always win.
            for (i = 0; i < defaultKeys.Length; i++)
            {
                if (!settings.ContainsKey(defaultKeys[i]))
                {
                    settings.Add(defaultKeys[i], defaultValues[i]);
                }
            }
        }

        /// <summary>
        /// Gets or sets a setting.
        /// </summary>
        /// <param name="key">The key of the setting.</param>
        /// <returns>The value of the setting.</returns>
        public string this[string key]
        {
            get
            {
                // An unknown key throws KeyNotFoundException. Setting a key adds or replaces it.
                return settings[key];
            }

            set
            {
                settings[key] = value;
            }
        }

        /// <summary>
        /// Save all settings to a file.
        /// </summary>
        /// <param name="filename">The file that contains the settings.</param>
        public void Save(string filename)
        {
            string[] rows = new string[settings.Count];
            int i = 0;
            foreach (KeyValuePair<string, string> kvp in settings)
            {
                // The constructor trims both sides when reading, so leading or trailing spaces in
                // a value do not survive a save and reload.
                rows[i] = kvp.Key + " = " + kvp.Value;
                i++;
            }

            File.WriteAllLines(filename, rows);
        }
    }
}
