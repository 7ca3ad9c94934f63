/*
 * Shows a scoreboard of cars with how many attack modes each has used and has left, and how long
 * its current attack mode still runs. UI update messages come in through ReceiveUIUpdateMessage,
 * which unpacks bulk refreshes and routes each message by its runtime type. Car, category, reset
 * and position messages go through a UICarManager that adds rows to the shared bound list. Attack
 * mode and session status messages edit rows already in that list, found by car ID. The time left
 * is recomputed on every session status message from the session time, and a cached activation
 * count lets a change in the user option be noticed and applied to all rows.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.SuperGrid;
using BeldeVel.Core.WinForms;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.ElementConfiguration;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardControls
{
    public class AttackModeScoreboardControl : BaseScoreboardControl<ScoreboardDataContainers.AttackModeScoreboardDataContainer>
    {

        /// <summary>
        /// Builds a container from each new car's message fields and adds it through AddNewItem; it
        /// also supplies the category colours the grid uses.
        /// </summary>
        private UICarManager<ScoreboardDataContainers.AttackModeScoreboardDataContainer> _uiCarManager;

        /// <summary>
        /// Cached copy of the user option, compared with the live value on every session status
        /// message to detect a change.
        /// </summary>
        private int _numberOfActivations;

        /// <summary>
        /// Sorted ascending by Position; handlers search its OriginalList by car ID.
        /// </summary>
        protected AdvBindingList<ScoreboardDataContainers.AttackModeScoreboardDataContainer> _list;

        public AttackModeScoreboardControl()
        {
            _numberOfActivations = WinFormsControlsUserOptions.FomulaENumberOfActivations;

            _list = new AdvBindingList<ScoreboardDataContainers.AttackModeScoreboardDataContainer>(new DefaultScoreboardSorter(ListSortDirection.Ascending), "Position", ListSortDirection.Ascending);

            // The first lambda turns car message fields into a row; the second passes that row to
            // AddNewItem.
            _uiCarManager = new UICarManager<ScoreboardDataContainers.AttackModeScoreboardDataContainer>(Color.White, _list, x => new ScoreboardDataContainers.AttackModeScoreboardDataContainer(x.ItemID, x.CarColor, x.CategoryString, x.CarMake), x => AddNewItem(x));

            // Row colours come from the car manager's category colour lookup for each container.
            ScoreboardDGV<ScoreboardDataContainers.AttackModeScoreboardDataContainer> scoreboardDGV = new ScoreboardDGV<ScoreboardDataContainers.AttackModeScoreboardDataContainer>(_list, "", x => _uiCarManager.GetCategoryColour(x), true, false, false);

            SetListAndDGV(_list, scoreboardDGV);

            SetAppearanceOptions();

            InitializeFiltering();
        }


        /// <summary>
        /// A bulk message is unpacked and each inner message is dispatched with anAllowRefresh
        /// false; any other message is dispatched once with true.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage)
        {
            if (aMessage is BulkRefreshDataUIUpdateMessage)
            {
                foreach (var msg in ((BulkRefreshDataUIUpdateMessage)aMessage).ListOfUIUpdateMessages)
                {
                    ReceiveUIUpdateMessage(msg, false);
                }
            }
            else
            {
                ReceiveUIUpdateMessage(aMessage, true);
            }
            
        }

        /// <summary>
        /// Checks the types in order and stops at the first match; a message of any other type is
        /// ignored.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            if (aMessage is CarUIUpdateMessage)
            {
                HandleCarUIUpdateMessage((CarUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is CategoryUIUpdateMessage)
            {
                HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is ResetUIUpdateMessage)
            {
                // The base control resets first, then the car manager resets its own state.
                HandleResetUIUpdateMessage();
                _uiCarManager.HandleResetUIUpdateMessage();
                return;
            }

            if (aMessage is PositionUIUpdateMessage)
            {
                // The car manager sees the position first, then this control updates the Position
                // column of the matching row.
                _uiCarManager.HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);
                HandlePositionUIUpdateMessage((PositionUIUpdateMessage)aMessage);

                return;
            }

            if (aMessage is AttackModeUIUpdateMessage)
            {
                HandleAttackModeUIUpdateMessage((AttackModeUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is SessionStatusUIUpdateMessage)
            {
                HandleSessionStatusUIUpdateMessage((SessionStatusUIUpdateMessage)aMessage);
                return;
            }

            if (aMessage is UserOptionsUIUpdateMessage)
            {
                HandleUserOptionsUIUpdateMessage((UserOptionsUIUpdateMessage)aMessage);
                return;
            }
        }

        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
        {
            
            // Only the ItemAdded result leads on; a count of 1 means the list was empty before
            // this car arrived.
            if (_uiCarManager.HandleCarUIUpdateMessage(aMessage) == eCarMessageResult.ItemAdded)
            {
                //This is the first car to be added, so need to do a refresh of the datagrid.
                if (_list.OriginalList.Count == 1)
                {
                    ResetBS();
                }
            }
        }

        private void HandleCategoryUIUpdateMessage(CategoryUIUpdateMessage aMessage)
        {
            _uiCarManager.HandleCategoryUIUpdateMessage(aMessage);
        }

        private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage aMessage)
        {
            // we only want to update the positions based upon the overall position.

            if (aMessage.PosType == PositionUIUpdateMessage.PositionType.Overall)
            {
                ScoreboardDataContainers.AttackModeScoreboardDataContainer car = _list.OriginalList.FirstOrDefault(x => x.CarID == aMessage.ItemID);
                if (car != null)
                {
                    UpdateTimeDataTypeValue(car.Position, car, "Position", aMessage.Position);
                }
            }
        }

        private void HandleAttackModeUIUpdateMessage(AttackModeUIUpdateMessage attackMsg)
        {
            ScoreboardDataContainers.AttackModeScoreboardDataContainer car = _list.OriginalList.FirstOrDefault(x => x.CarID == attackMsg.ItemID);
            // Messages for cars that have no row yet are dropped.
            if(car == null) {return;}

            car.NumberOfAttackModesUsed = attackMsg.NumberOfAttackModesUsed;
            // Uses the live option rather than the cached count; for example, 2 activations with 1
            // used gives 1 remaining.
            car.NumberOfAttackModesRemaining = WinFormsControlsUserOptions.FomulaENumberOfActivations - attackMsg.NumberOfAttackModesUsed;
            car.StartTimeOfCurrentAttackMode = attackMsg.StartTimeOfCurrentAttackMode;

        }

        private void HandleSessionStatusUIUpdateMessage(SessionStatusUIUpdateMessage sessionStatusMsg)
        {
            // deal with the times remaining on the attack modes

            bool numberOfActivationsChange = false;

            // When the option has changed, every row's remaining count is recomputed in the loop
            // below.
            if (WinFormsControlsUserOptions.FomulaENumberOfActivations != _numberOfActivations)
            {
                _numberOfActivations = WinFormsControlsUserOptions.FomulaENumberOfActivations;
                numberOfActivationsChange = true;
            }

            foreach (var toUpdate in _list.OriginalList)
            {
                if (numberOfActivationsChange)
                {
                    toUpdate.NumberOfAttackModesRemaining = _numberOfActivations - toUpdate.NumberOfAttackModesUsed;
                }


                // No active attack mode, so Double.MaxValue is stored instead of a time.
                if (!toUpdate.StartTimeOfCurrentAttackMode.HasValue)
                {
                    UpdateTimeDataTypeValue(toUpdate.TimeRemainingInCurrentAttackMode, toUpdate, "TimeRemainingInCurrentAttackMode", Double.MaxValue);
                }
                else
                {
                    // Attack mode length minus the time elapsed since it started; for example, a
                    // length of 240 at session time 1000 with a start at 900 gives 240 - 100 =
                    // 140.
                    double timeLeft = WinFormsControlsUserOptions.FomulaEAttackModeLength -
                                       (sessionStatusMsg.SessionTime - toUpdate.StartTimeOfCurrentAttackMode.Value);

                    // A mode that started at 700 would give 240 - 300 = -60, which is shown as 0.
                    if (timeLeft < 0.0)
                    {
                        timeLeft = 0.0;
                    }

                    UpdateTimeDataTypeValue(toUpdate.TimeRemainingInCurrentAttackMode, toUpdate, "TimeRemainingInCurrentAttackMode", timeLeft);
                }               

            }

        }

        protected override ScoreboardDataContainers.AttackModeScoreboardDataContainer GetNewDataContainer()
        {
            // Rows are never made here; the car manager's factory creates them.
            return null;
        }




    }
}
