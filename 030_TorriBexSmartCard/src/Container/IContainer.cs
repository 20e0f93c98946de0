using System;
using System.Collections.Generic;
using TorriBex.SmartCard.Applet;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Container
{
    /// <summary>
    /// Defines the interface for a Container Object
    /// </summary>
    public interface IContainer
    {
        /// <summary>
        /// Gets the the elements within the container object
        /// </summary>
        Dictionary<string, ContainerElement> Elements { get; }

        /// <summary>
        /// Indicates whether the container is optional or not
        /// </summary>
        bool Optional { get; }

        /// <summary>
        /// Indicates whether the container is read only or not
        /// </summary>
        bool ReadOnly { get;  }

        /// <summary>
        /// Gets if the container is selected
        /// </summary>
        bool Selected { get; set; }

        /// <summary>
        /// Gets if container is valid
        /// </summary>
        bool Valid { get; }

        /// <summary>
        /// Reads in Container From A Card
        /// </summary>
        /// <param name="reader">Reader object containing the containers</param>
        void Read(IReader reader);

        /// <summary>
        /// Used for testing purpose to compare in memory container with the container on the card.
        /// </summary>
        bool Validate(IReader reader);

        /// <summary>
        /// Writes a container object to a given card
        /// </summary>
        /// <param name="reader">Reader to write container to</param>
        void Write(IReader reader);
    }
}
