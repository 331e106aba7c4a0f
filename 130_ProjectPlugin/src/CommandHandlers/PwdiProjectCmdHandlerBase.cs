/*
 * Adapts the untyped ICmdHandler interface to a typed NamedObject subtype T. The untyped members
 * cast to T and call virtual overloads. By default CanExecute returns null, WillStart returns true
 * and Ended does nothing. Type reports typeof(T), which serves as the dispatch key.
 */
using System;
using PwdiProject;
using PwdiProjectPresentation;

namespace ProjectPlugin.CommandHandlers
{

	public class PwdiProjectCmdHandlerBase<T> : ICmdHandler where T : NamedObject
	{
		public PwdiProjectCmdHandlerBase(CommandId id)
		{
			Id = id;
		}

		public CommandId Id { get; protected set; }
		public virtual bool? CanExecute(T obj)
		{
			return null;
		}

		public virtual bool WillStart(T obj)
		{
			return true;
		}

		public virtual void Ended(T obj)
		{
			
		}

		public Type Type
		{
			get { return typeof(T); }
		}

		/// <summary>
		/// A non-T argument throws InvalidCastException.
		/// </summary>
		public bool? CanExecute(NamedObject obj)
		{
			return CanExecute((T)obj);
		}

		public bool WillStart(NamedObject obj)
		{
			return WillStart((T)obj);
		}

		public void Ended(NamedObject obj)
		{
			Ended((T)obj);
		}
	}
}
