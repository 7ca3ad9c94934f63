using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using System;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Export.Interfaces;

/// <summary>
/// Interface for processing UI Update messages into session data repository
/// </summary>
public interface IMessageProcessor
{
    #region Properties

    /// <summary>
    /// Event raised when message statistics are updated
    /// </summary>
    public event EventHandler<MessageStatisticsEventArgs> StatisticsUpdated;

    /// <summary>
    /// Processes individual message into repository
    /// </summary>
    public void ProcessMessage(IUIUpdateMessage message);

    /// <summary>
    /// Processes multiple messages in batch
    /// </summary>
    public void ProcessBulkMessages(IEnumerable<IUIUpdateMessage> messages);

    /// <summary>
    /// Gets current statistics about processed messages
    /// </summary>
    public IReadOnlyDictionary<String, Int32> GetMessageStatistics();

    /// <summary>
    /// Resets statistics counters
    /// </summary>
    public void ResetStatistics();

    #endregion Properties
} 
