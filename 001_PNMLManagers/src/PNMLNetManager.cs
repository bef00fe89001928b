/*
 * Keeps two name-keyed tables: one of modifiers used as commands and one of properties, which
 * subclasses fill through AddCommand and AddProperty. Names are normalized both when stored and
 * when looked up, so a caller's spelling only has to match up to case and runs of punctuation.
 * Apply runs a command only after its Applies check passes, and unknown names give false or do
 * nothing.
 */
using System.Collections;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using PNML;
using PNMLModifiers;
using PNMLProperties;

namespace PNMLManagers
{
    public abstract class PNMLNetManager
    {
        private Hashtable _commands;
        private Hashtable _properties;

        protected PNMLNetManager()
        {
            _commands = new Hashtable();
            _properties = new Hashtable();
        }

        private static readonly Regex NormalizeRx = new Regex("\\W+", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);

        /// <summary>
        /// Each run of non-word characters becomes one space, and the result is lowercased.
        /// "H-Flip" gives "h flip", which does not match the stored "hflip".
        /// </summary>
        private static string Normalize(string name)
        {
            return NormalizeRx.Replace(name, " ").ToLower();
        }

        protected void AddCommand(string name, IPNMLModifier m)
        {
            name = Normalize(name);
            // Normalization never turns a non-empty name into an empty one, so this check only
            // drops the empty string.
            if (name.Length == 0)
            {
                return;
            }
            _commands[name] = m;
        }

        protected void AddProperty(string name, IPNMLProperty p)
        {
            name = Normalize(name);
            if (name.Length == 0)
            {
                return;
            }
            _properties[name] = p;
        }

        [IndexerName("Applies")]
        public virtual bool this[string name, IPNMLSelection sel]
        {
            get
            {
                name = Normalize(name);
                if (name.Length == 0 || !_commands.Contains(name))
                {
                    return false;
                }
                return ((IPNMLModifier) _commands[name]).Applies(sel);
            }
        }

        public virtual void Apply(string name, IPNMLSelection sel)
        {
            name = Normalize(name);
            // The indexer normalizes the name again, which leaves an already normalized name
            // unchanged. The command runs only when it applies to sel.
            if (!this[name, sel])
            {
                return;
            }
            ((IPNMLModifier) _commands[name]).Apply(sel);
        }

        public bool HoldsOn(string name, IPNMLSelection sel)
        {
            name = Normalize(name);
            if (name.Length == 0 || !_properties.Contains(name))
            {
                return false;
            }
            return ((IPNMLProperty) _properties[name]).Applies(sel);
        }
    }
}
