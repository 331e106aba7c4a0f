/*
 * Brackets a project update in a using block: BeginUpdate runs on construction, with its success
 * in Locked, and EndUpdate on disposal, passing NeedUpdate and a flag that is true only if the
 * project was not checked out beforehand.
 */
using System;
using System.Net;
using PwdiProject;
using SolriLia;

namespace PwdiProjectPresentation
{
	public class ProjectLocker : IDisposable
	{
		public ProjectLocker(ProjectDocument proj)
		{
			_proj = proj;
			_needUnlock = !proj.CheckedOut;

			Locked = _proj.BeginUpdate() == HttpStatusCode.OK;
		}

		public bool Locked
		{
			get;
			private set;
		}

		public bool NeedUpdate { get; set; }

		public void Dispose()
		{
			_proj.EndUpdate(NeedUpdate, false, _needUnlock);
		}

		private readonly ProjectDocument _proj;
		private readonly bool _needUnlock;

	}
}
