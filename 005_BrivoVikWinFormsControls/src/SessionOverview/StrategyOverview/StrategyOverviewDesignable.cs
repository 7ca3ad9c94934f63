/*
 * Fixes the generic base overview to strategy stints, cars and options. Its override returns a new
 * StrategyOverviewOptions on each call, and it disposes its component container along with itself.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Timers;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using NodaTime;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.StringDrawing;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview;

public class StrategyOverviewDesignable : BaseOverview<Guid, StrategyOverviewOptions, StrategyOverviewStint, StrategyOverviewCar>
{
#region Component Designer generated code
	//Required by the Component Designer
	private IContainer components;

	/// <summary>
	/// Passes the fixed values 6d and 6 to the base, where the other constructor passes the
	/// caller's race duration and lap count.
	/// </summary>
	public StrategyOverviewDesignable() : base(6d, 6)
	{
	}

	public StrategyOverviewDesignable(double aRaceDuration, int raceDurationLaps) : base(aRaceDuration, raceDurationLaps)
	{
	}

	/// <summary>
	/// Gets the new options instance.
	/// </summary>
	/// <returns>empty options instance.</returns>
	protected override StrategyOverviewOptions GetNewOptionsInstance()
	{
		return new StrategyOverviewOptions();
	}

	//UserControl1 overrides dispose to clean up the component list.
	protected override void Dispose(bool disposing)
	{
		// The component container is disposed only on explicit disposal, while the base is
		// disposed in both cases.
		if (disposing)
		{
			if (components != null)
			{
				components.Dispose();
			}
		}
		base.Dispose(disposing);
	}

	private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();

		this.AutoScaleMode = AutoScaleMode.Font;
	}
#endregion
}
