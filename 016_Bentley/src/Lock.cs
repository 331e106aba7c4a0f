using System;
namespace Bentley
{
	internal class Lock : IDisposable
	{
      private object m_object;

      public Lock (object @object)
      {
         m_object = @object;
         System.Threading.Monitor.Enter (m_object);
      }

      protected virtual void Dispose (bool disposing)
      {
         if (disposing)
         {
            System.Threading.Monitor.Exit (m_object);
         }
      }

      /// <inheritdoc />
      /// <summary>Performs the necessary release for this object</summary>
      public void
      Dispose ()
      {
         Dispose (true);
         /* Tell the garbage collector not to call Finalize since we already released things manually */
         GC.SuppressFinalize (this);
      }
   }
}
