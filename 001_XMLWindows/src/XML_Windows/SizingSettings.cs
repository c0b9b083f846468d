/*
 * Stores named integer values as a JSON dictionary in the application's "sizing" setting. Each
 * lookup or write re-reads that setting, and each write saves the whole dictionary back.
 */
namespace XML_Windows {
    using Newtonsoft.Json;
    using System.Collections.Generic;

    internal class sizingSettings {
        private static Dictionary<string, int> values;

        private static Dictionary<string, int> getValues() {
            string settingVals = Properties.Settings.Default.sizing;
            // When the setting is blank, the previously loaded dictionary is kept rather than
            // cleared.
            if (!string.IsNullOrWhiteSpace(settingVals)) { values = JsonConvert.DeserializeObject<Dictionary<string, int>>(settingVals); }
            if (values == null) { values = new Dictionary<string, int>(); }

            return values;
        }

        public static bool tryGetValue(string name, out int value) {
            var values = getValues();
            // Lowercasing makes "Width" and "width" the same key, matching setValue.
            name = name.ToLower();
            return values.TryGetValue(name, out value);
        }

        public static void setValue(string name, int value) {
            var values = getValues();
            name = name.ToLower();
            // Adds or overwrites, so duplicate names never throw.
            if (values.ContainsKey(name)) { values[name] = value; }
            else { values.Add(name, value); }
            Properties.Settings.Default.sizing = JsonConvert.SerializeObject(values);
            Properties.Settings.Default.Save();
        }
    }
}
