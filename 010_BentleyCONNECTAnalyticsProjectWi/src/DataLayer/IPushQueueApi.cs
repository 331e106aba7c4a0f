namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
  using System.Collections.Generic;
  using System.Linq;
  using Connection;
  using Dto;

  internal interface IPushQueueApi
  {
    /// <summary>
    ///   Gets the next items
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="maxCount">Maximum nuber of items to return</param>
    /// <param name="subscriber"></param>
    /// <returns>Topmost records from the push queue up to the maxCount specified</returns>
    /// <remarks>
    /// Deleting entries from the queue is done using <see cref="DeleteQueueEntries"/>. This method will throw an exception
    /// if any records has been extracted from the queue for delivery to a subscriber. In other words, clients need
    /// to complete ACK processing for dequeued entries before calling this method again. If distribution to a subscriber failed, 
    /// clients should ACK the work and set it to be in a Faulty state. Both <see cref="DeleteQueueEntries"/> and <see cref="PeekForSubscriber"/> 
    /// ignore Faulty entries.
    /// </remarks>
    List<QueuedRevisionRecord> Dequeue(IScopedConnection connection, uint maxCount, ulong? subscriber = default(ulong?));

    /// <summary>
    ///   Gets the up to the state revision records by guid, including Delete operation
    /// </summary>
    /// <param name="connection"></param>
    /// <param name="subscriber"></param>
    /// <param name="maxCount">Maximum nuber of items to return</param>
    List<QueuedRevisionRecord> PeekForSubscriber(IScopedConnection connection, ulong subscriber, uint maxCount);
    void DeleteQueueEntries(IScopedConnection connection, IEnumerable<QueuedRevisionRecord> entries);
  }
}
