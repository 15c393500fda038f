/*
 * Base presenter that requires a non-null view and invokes the overridable AttachToViewEvents from
 * its constructor, before derived constructor bodies run.
 */
using System;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
	public abstract class PresenterBase<TView>
	{
		private readonly TView _view;

		public PresenterBase(TView view)
		{
			if (view == null)
			{
				throw new ArgumentNullException("view");
			}
			_view = view;
			AttachToViewEvents(_view);
		}

		public TView View
		{
			get { return _view; }
		}

		protected virtual void AttachToViewEvents(TView view)
		{
		}
	}
}
