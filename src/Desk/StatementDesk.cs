/*
 * Registers a dialog option through which the player pays a configured fee for a printed bank
 * statement, and decides when that option is offered and what it does. Install builds and
 * registers the dialog with this class as its logic, pins the dialog's preset in memory, then
 * tries to list its message ID in a tab of the DialogUIRework mod. Through the dialog logic
 * interface, IsDialogShown filters the option, ShouldDialogSucceedOverride forces the outcome from
 * whether a statement preset can be found, and OnDialogExecute labels the fee and prints the
 * statement on success. Fee is read from config on every access.
 */
using System;
using System.Linq;
using System.Reflection;

using UnityEngine;

using Ledger.Model;

namespace Ledger.Desk
{
    /// <summary>
    /// The bank desk becomes a paid service: the player can ask for a
    /// printed bank statement.
    /// </summary>
    public partial class StatementDesk : SOD.Common.Helpers.DialogObjects.IDialogLogic
    {
        private const string DeskPreset = "CityHallLobby";

        internal const string Name = "ledger_desk_statement";

        internal static void Install()
        {
            // Answer() is evaluated once here, so the exit line's wording follows the fee at
            // install time, not later config changes.
            var dialog = SOD.Common.Lib.Dialogs.Builder(Name)
                .SetText("I'd like a printed bank statement.")
                .SetDialogLogic(new StatementDesk())
                .AddResponse(Answer(), isExitDialog: true)
                .AddResponse("Sorry, the printer's down today.")
                .ModifyDialogOptions(p =>
                {
                    // A flat cost with no percentage scaling and no success roll, so the outcome
                    // comes only from ShouldDialogSucceedOverride.
                    p.cost = Fee;
                    p.usePercentageCost = false;
                    p.useSuccessTest = false;
                })
                .CreateAndRegister();

            // Keeps the in-memory preset from being unloaded as unused.
            if (dialog.Preset != null)
            {
                dialog.Preset.hideFlags |= HideFlags.DontUnloadUnusedAsset;
            }

            // msgID is null when the preset is null, and PlaceInTransactionTab then returns at
            // once.
            PlaceInTransactionTab(dialog.Preset?.msgID);
        }

        /// <summary>
        /// Negative config values are clamped to zero. For example, -5 gives a fee of 0, which also
        /// switches Answer to the short line.
        /// </summary>
        private static int Fee => Math.Max(0, Plugin.Cfg.StatementFee.Value);

        /// <summary>The desk's line when printing costs.</summary>
        private static string Answer()
        {
            return Fee > 0
                ? "Here you are. The printing fee is on the statement."
                : "Here you are.";
        }

        public bool IsDialogShown(DialogPreset preset, Citizen saysTo, SideJob jobRef)
        {
            try
            {
                // The option shows only at the desk and only when the player can pay. With a fee
                // of 0, the money check always passes. Any exception hides the option instead of
                // breaking the dialog.
                return AtDesk(saysTo) && GameplayController.Instance.money >= Fee;
            }
            catch (Exception e)
            {
                Plugin.Log.LogWarning($"[desk] {e.Message}");
                return false;
            }
        }

        public DialogController.ForceSuccess ShouldDialogSucceedOverride(
            DialogController instance,
            EvidenceWitness.DialogOption dialog,
            Citizen saysTo,
            NewNode where,
            Actor saidBy)
        {
            // Success depends only on whether a statement preset exists, so the dialog fails when
            // there is nothing to print into.
            return StatementWindow.CanPrint
                ? DialogController.ForceSuccess.success
                : DialogController.ForceSuccess.fail;
        }

        public void OnDialogExecute(
            DialogController instance,
            Citizen saysTo,
            Interactable saysToInteractable,
            NewNode where,
            Actor saidBy,
            bool success,
            NewRoom roomRef,
            SideJob jobRef)
        {
            try
            {
                // A failed dialog neither labels a fee nor prints.
                if (!success) return;

                if (Fee > 0)
                {
                    // Only a charged fee tags the upcoming dialog_cost entry with the Services
                    // category and statement memo.
                    Bank.LabelNext("dialog_cost", "Services", "Bank statement");
                }

                StatementWindow.Print(Fee);
            }
            catch (Exception e)
            {
                Plugin.Log.LogError($"[desk] {e}");
            }
        }

        /// <summary>
        /// Adds the statement line to the 'Transaction' tab of DialogUIRework,
        /// when that mod is loaded.
        /// </summary>
        private static void PlaceInTransactionTab(string msgId)
        {
            if (string.IsNullOrEmpty(msgId)) return;
            try
            {
                // Each step yields null if the assembly, the type or a public static
                // AddIDs(string, string[]) is absent. The null check below then skips the
                // integration silently.
                var method = AppDomain.CurrentDomain.GetAssemblies()
                    .FirstOrDefault(a => a.GetName().Name == "DialogUIRework")
                    ?.GetType("DialogUIRework.TabbedDialogUI")
                    ?.GetMethod("AddIDs", BindingFlags.Public | BindingFlags.Static,
                        null, new[] { typeof(string), typeof(string[]) }, null);
                if (method == null) return;

                // The method is static, so the target is null. It gets the tab name and a
                // one-element ID array.
                method.Invoke(null, new object[] { "Transaction", new[] { msgId } });
                Plugin.Log.LogInfo("[desk] placed the statement line in the 'Transaction' tab of DialogUIRework.");
            }
            catch (Exception e)
            {
                Plugin.Log.LogWarning($"[desk] DialogUIRework integration failed: {e.Message}");
            }
        }
    }
}
