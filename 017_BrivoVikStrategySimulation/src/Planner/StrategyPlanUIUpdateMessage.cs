/*
 * Carries one strategy plan and its result from a sender to a target control through the UI update
 * system. It also holds the car ID, a display colour, a custom flag and an FCY-handling flag.
 * Clone builds a new message from the same values.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using System;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BeldeVel.StrategySimulation.Strategy;

namespace BrivoVik.StrategySimulation.Planner
{
	public class StrategyPlanUIUpdateMessage : BaseUIUpdateMessage
	{
		/// <summary>
		/// Passes String.Empty as the only base argument. Plan and Result stay null, and the flags
		/// stay false.
		/// </summary>
		public StrategyPlanUIUpdateMessage()
			: base(String.Empty)
		{
		}

		public StrategyPlanUIUpdateMessage(string carID, System.Drawing.Color strategyColor, StrategyPlan plan, StrategyResult result, bool handleInFCY, Guid targetControlID, Guid senderID, bool isCustom = false)
			: base(carID, targetControlID, senderID)
		{
			this.Plan = plan;
			this.Result = result;
			this.IsCustom = isCustom;
			this.StrategyColor = strategyColor;
			this.HandleInFCY = handleInFCY;
		}

		public StrategyPlan Plan { get; }

		public StrategyResult Result { get; }

		public bool IsCustom { get; }

		public System.Drawing.Color StrategyColor { get; }

		public bool HandleInFCY { get; }

		public override IUIUpdateMessage Clone()
		{
			// ItemID is passed in the carID position, so the clone carries the identifier the
			// original was built with.
			return new StrategyPlanUIUpdateMessage(this.ItemID, this.StrategyColor, this.Plan, this.Result, this.HandleInFCY, this.TargetControlID, this.SenderID, this.IsCustom);
		}
	}
}
