/*
 * Base class for card applets that group named data containers and drive them as one unit.
 * Subclasses register their containers in the Containers map. Validate is expected to check the
 * applet on a reader, and the Read overloads then hand the reader to each container that is both
 * selected and valid. Selection is stored on the containers themselves, so SelectAll, DeSelectAll
 * and Selected all work through the map.
 */
using System;
using System.Collections.Generic;
using TorriBex.SmartCard.Container;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Applet
{
    public abstract class AbstractApplet : IApplet
    {
        /// <summary>
        /// Keyed by container name and filled by subclass constructors; Dictionary.Add throws if
        /// two containers share a key.
        /// </summary>
        public Dictionary<string, IContainer> Containers { get; protected set; }
        public virtual bool ReadOnly { get { return true; } }
        /// <summary>
        /// True as soon as any one container is selected; an empty map gives false.
        /// </summary>
        public virtual bool Selected
        {
            get
            {
                foreach (var c in Containers.Values)
                {
                    if (c.Selected)
                    {
                        return true;
                    }
                }
                return false;
            }
        }
        /// <summary>
        /// Set by each subclass's Validate; this class itself reads only the containers' Valid
        /// flags, not this one.
        /// </summary>
        public bool Valid { get; protected set; }

        public AbstractApplet()
        {
            Containers = new Dictionary<string, IContainer>();
        }

        public virtual void Read(IReader reader)
        {
            foreach (var c in Containers.Values)
            {
                if (c.Selected && c.Valid)
                {
                    try
                    {
                        c.Read(reader);
                    }
                    catch (SmartCardException smartCardException)
                    {
                        // A card error with status bytes 0x69 0x82 is swallowed, so that one
                        // container is skipped and the loop goes on; any other status is rethrown
                        // and ends the read.
                        if (smartCardException.SW1 != 0x69 || smartCardException.SW2 != 0x82)
                        {
                            throw smartCardException;
                        }
                    }
                }
            }
        }
        public virtual void Read(IReader reader, string pin)
        {
            PresentPIN(reader, pin);
            // Unlike the PIN-less overload, no error is filtered here, so the first failing
            // container ends the read.
            foreach (var c in Containers.Values)
            {
                if (c.Selected && c.Valid)
                {
                    c.Read(reader);
                }
            }
        }
        public virtual void SelectAll()
        {
            foreach (var c in Containers.Values)
            {
                c.Selected = true;
            }
        }
        public virtual void DeSelectAll()
        {
            foreach (var c in Containers.Values)
            {
                c.Selected = false;
            }
        }
        public virtual void Write(IReader reader)
        {
            throw new NotImplementedException();
        }

        public abstract void PresentPIN(IReader reader, string pin);
        public abstract bool Validate(IReader reader);
    }
}
