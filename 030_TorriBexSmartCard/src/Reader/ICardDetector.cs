using System;

namespace TorriBex.SmartCard.Reader
{
    /// <summary>
    /// Interface for CardDetector object
    /// </summary>
    public interface ICardDetector
    {
        /// <summary>
        /// Card Detection Event
        /// </summary>
        event EventHandler<CardDetectionEventArgs> CardDetection;

        /// <summary>
        /// Gets or sets the CardInsertedDetectionInterval in milliseconds
        /// a low value will cause cards to detected quicker
        /// a high value will cause the card to be detected slower
        /// </summary>
        int CardInsertedDetectionInterval { get; set; }

        /// <summary>
        /// Reference to reader object
        /// </summary>
        IReader CardReader { get; }

        /// <summary>
        /// Gets or sets the CardRemovedDetectionInterval in milliseconds
        /// a low value will cause cards removal to detected quicker
        /// a high value will cause the card removal to be detected slower
        /// </summary>
        int CardRemovedDetectionInterval { get; set; }

        /// <summary>
        /// Determines if the card detection thread is running or not
        /// </summary>
        bool IsRunning { get; }

        /// <summary>
        /// Determines if the power on card should be called or not
        /// </summary>
        bool PowerOnCard { get; set; }

        /// <summary>
        /// Indicates if a card is present
        /// </summary>
        bool CardPresent { get; }

        /// <summary>
        /// Starts the Card Detection Process
        /// </summary>
        void Start();

        /// <summary>
        /// Stops the Card Detection Process
        /// </summary>
        void Stop();

        /// <summary>
        /// Reset the card state to indicate that a card has been removed
        /// </summary>
        void ResetCardState();
    }
}
