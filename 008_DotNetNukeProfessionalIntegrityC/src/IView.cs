/*
 * Minimal view surface a presenter needs: postback flag, Load event and data binding.
 */
using System;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
	public interface IView
	{
		bool IsPostBack { get; }
		event EventHandler Load;
		void DataBind();
	}
}
