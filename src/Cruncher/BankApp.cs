using System;
using System.Collections.Generic;
using System.Linq;
using TMPro;
using UnityEngine;
using UnityEngine.Events;
using UnityEngine.UI;
using Ledger.Model;

namespace Ledger.Cruncher
{
    /// <summary>
    /// The bank app's screen. Leaving it goes through the computer's controller,
    /// which takes the user back out of the app.
    /// </summary>
    public class BankApp : CruncherAppContent
    {
        internal Tab Current;
        internal int Page;
        /// <summary>
        /// Which entries the statement shows: all of them, or only money in or only money out.
        /// </summary>
        internal Filter Show;
        /// <summary>
        /// The account whose history the statement shows, or null for the whole statement.
        /// </summary>
        internal string History;

        private float _noticeUntil;

        private bool _prepared;
        private bool _built;

        /// <summary>Whatever is on the screen right now.</summary>
        private IView _view;

        /// <summary>When the cells are next checked against what is shown (unscaled time, seconds).</summary>
        private float _next;

        internal int Pages = 1;
        internal string Notice = "";

        /// <summary>Last thing put on the screen, so it only repaints when something changed.</summary>
        private string _signature = "";

        public BankApp(IntPtr ptr) : base(ptr)
        {
        }

        public override void Setup(ComputerController cc)
        {
            controller = cc;
            Prepare();
        }

        public override void OnSetup()
        {
            Prepare();
        }

        public override void PrintButton()
        {
        }

        /// <summary>
        /// Takes the fonts and the click sound from the cloned mail screen, renames
        /// the title and wires the Exit button.
        /// </summary>
        private void Prepare()
        {
            if (_prepared) return;
            // The flag is set before the work, so a setup that throws is not retried on the next
            // call, and Update still goes on to build the view.
            _prepared = true;
            try
            {
                TextMeshProUGUI title = transform.Find("AppTitleText")?.GetComponent<TextMeshProUGUI>();
                TextMeshProUGUI body = transform.Find("VmailDisplay/VmaiDisplay/ElementParent/VmailText")?.GetComponent<TextMeshProUGUI>();
                ComputerOSMultiSelectElement row = transform.Find("VmaiList")?.GetComponent<ComputerOSMultiSelect>()
                    ?.elementPrefab?.GetComponent<ComputerOSMultiSelectElement>();
                TextMeshProUGUI any = GetComponentInChildren<TextMeshProUGUI>(true);

                // Each font copies the first text that was found, in the order given, and falls
                // back to the first text anywhere in the screen, inactive ones included.
                Ui.Copy(Ui.From(body ?? row?.elementText2 ?? any), Ui.BodyFont);
                Ui.Copy(Ui.From(row?.elementText ?? title ?? any), Ui.CapsFont);
                Ui.Copy(Ui.From(title ?? row?.elementText ?? any), Ui.TitleFont);

                if (Plugin.Cfg.DebugLogging.Value)
                {
                    IEnumerable<string> children = Enumerable.Range(0, transform.childCount)
                        .Select(i => transform.GetChild(i).name);
                    Plugin.Log.LogInfo($"[cruncher] bank app: children [{string.Join(", ", children)}]; fonts: body " +
                        $"{Ui.BodyFont.Font?.name} {Ui.BodyFont.Style}, caps {Ui.CapsFont.Font?.name} {Ui.CapsFont.Style}");
                }

                foreach (ComputerOSUIComponent part in GetComponentsInChildren<ComputerOSUIComponent>(true))
                {
                    if (part != null && part.sfx != null)
                    {
                        Ui.ClickSound = part.sfx;
                        break;
                    }
                }

                if (title != null) title.text = "Ledger";

                TextMeshProUGUI exitText = transform.Find("Exit/Text (TMP)")?.GetComponent<TextMeshProUGUI>();
                if (exitText != null) exitText.text = "Exit";

                Button exit = transform.Find("Exit")?.GetComponent<Button>();
                // The Action is converted to an IL2CPP UnityAction so the native event can hold
                // it.
                if (exit != null) exit.onClick.AddListener((UnityAction)new Action(Exit));
                else Plugin.Log.LogWarning("[cruncher] bank app: no Exit button");
            }
            catch (Exception e)
            {
                Plugin.Log.LogError($"[cruncher] bank app setup failed: {e}");
            }
        }

        private void Update()
        {
            try
            {
                // Nothing is drawn until Prepare has run.
                if (!_prepared) return;

                if (!_built)
                {
                    // The layout needs the window's height, which is only there once it is shown.
                    RectTransform rect = GetComponent<RectTransform>();
                    float height = rect != null ? rect.rect.height : 0f;
                    // The rect has no height while the window is hidden, so this returns every
                    // frame, without the half-second throttle, until the window is shown.
                    if (height <= 0.0001f) return;

                    Ui.Height = height;
                    Look look = Plugin.Cfg.Look.Value;
                    if (look == Look.Modern) _view = new ModernView(this);
                    else _view = new ClassicView(this, look == Look.Retro);
                    _view.Build(rect);
                    _built = true;

                    if (Plugin.Cfg.DebugLogging.Value)
                        Plugin.Log.LogInfo($"[cruncher] bank app built ({look}), window {rect.rect.width:0.###}×{height:0.###}");
                }

                // Unscaled time keeps the checks running every half second while the game is
                // paused.
                if (Time.unscaledTime < _next) return;
                _next = Time.unscaledTime + 0.5f;

                // Clearing the notice changes the signature, so the screen repaints without it.
                if (Notice.Length > 0 && Time.unscaledTime > _noticeUntil) Notice = "";

                string signature = Signature();
                if (signature == _signature) return;
                _signature = signature;
                _view?.Render();
            }
            catch (Exception e)
            {
                Plugin.Log.LogError($"[cruncher] bank app: {e}");
                // After an error the next check waits 5 seconds, so a repeating fault is logged at
                // most once in that time.
                _next = Time.unscaledTime + 5f;
            }
        }

        /// <summary>Whether the one logged in is the player.</summary>
        internal bool Mine => controller?.loggedInAs != null && controller.loggedInAs.isPlayer;

        private string Signature()
        {
            float now = SessionData.Instance.gameTime;
            // With this, a change to the newest entry's time or amount repaints even when the
            // entry count stays the same.
            Entry last = Journal.Entries.Count > 0 ? Journal.Entries[Journal.Entries.Count - 1] : null;
            // Every input that can change the screen: a repaint replaces cell text,
            // which is expensive, so the signature has to be complete.
            return string.Join(";",
                Current, Page, Show, History ?? "", Notice, Mine,
                Bank.Balance,
                Journal.Entries.Count,
                last?.T ?? 0f, last?.Amount ?? 0,
                // A due date falls due during the day: the countdown only moves on
                // a repaint, so the hour has to be part of the signature.
                Mathf.FloorToInt(now),
                string.Join(",", Bank.AllBills.Select(b => $"{b.Id}:{b.Status}:{b.AmountDue}")),
                string.Join(",", Bank.Accounts.Select(a => $"{a.Id}:{a.Balance}")));
        }

        // ----- navigation, called from the view -----

        internal void Exit()
        {
            controller?.OnAppExit();
        }

        internal void Open(Tab tab)
        {
            Current = tab;
            Page = 0;
            // Only the Statement tab keeps the account whose history is shown.
            if (tab != Tab.Statement) History = null;
            Refresh();
        }

        internal void OpenHistory(string accountId)
        {
            Current = Tab.Statement;
            Page = 0;
            History = accountId;
            Refresh();
        }

        internal void CloseHistory()
        {
            History = null;
            Page = 0;
            Refresh();
        }

        internal void SetFilter(Filter filter)
        {
            Show = filter;
            Page = 0;
            Refresh();
        }

        internal void NextFilter()
        {
            // Cycles All, In, Out, then back to All.
            SetFilter(Show == Filter.All ? Filter.In : Show == Filter.In ? Filter.Out : Filter.All);
        }

        /// <summary>Forces a repaint on the next check.</summary>
        internal void Refresh()
        {
            // An empty signature never matches a real one, and a zero deadline makes the very next
            // Update check.
            _signature = "";
            _next = 0f;
        }

        internal void Turn(int delta)
        {
            // The Math.Max keeps the upper bound from dropping below 0, which Math.Clamp would
            // reject when Pages is 0. With 3 pages and Page 2, a turn of +1 stays on 2 and does
            // not repaint.
            int page = Math.Clamp(Page + delta, 0, Math.Max(0, Pages - 1));
            if (page == Page) return;
            Page = page;
            Refresh();
        }

        /// <summary>Shows a short message for a few seconds.</summary>
        internal void Say(string text)
        {
            Notice = text;
            _noticeUntil = Time.unscaledTime + 4f;
            Refresh();
        }

        // ----- money, called from the view -----

        internal void Pay(IBill bill)
        {
            try
            {
                // A failed check or a failed payment only shows a notice. An exception is logged
                // and shows nothing. The amount is read before paying, since a paid-off bill then owes 0.
                int amount = bill.AmountDue;
                if (Bank.Balance < amount) Say("Not enough money.");
                else if (!bill.Pay()) Say("The payment didn't go through.");
                else Say($"Paid {Money(amount)} to {bill.Payee}.");
            }
            catch (Exception e)
            {
                Plugin.Log.LogError($"[cruncher] bank app payment failed: {e}");
            }
        }

        internal void Deposit(string id)
        {
            try
            {
                // The step, or the whole balance if that is smaller. With a step of 100 and a
                // balance of 40, 40 moves, and a balance of 0 moves nothing.
                int amount = Math.Min(Step, Bank.Balance);
                if (amount <= 0 || !Bank.Deposit(id, amount)) Say("Not enough money.");
                else Refresh();
            }
            catch (Exception e)
            {
                Plugin.Log.LogError($"[cruncher] bank app deposit failed: {e}");
            }
        }

        internal void Withdraw(string id)
        {
            try
            {
                var account = Bank.GetAccount(id);
                // An unknown account or an empty one gives 0, which shows "Nothing to withdraw."
                int amount = account == null ? 0 : Math.Min(Step, account.Balance);
                if (amount <= 0 || !Bank.Withdraw(id, amount)) Say("Nothing to withdraw.");
                else Refresh();
            }
            catch (Exception e)
            {
                Plugin.Log.LogError($"[cruncher] bank app withdraw failed: {e}");
            }
        }

        /// <summary>How much one deposit or withdrawal moves, at least 1.</summary>
        internal static int Step => Math.Max(1, Plugin.Cfg.TransferStep.Value);

        // ----- text helpers -----

        /// <summary>
        /// Entries for money moved between the player's own accounts, and the bank's
        /// own entries.
        /// </summary>
        internal static bool Internal(Entry e)
        {
            return e.Category == "Transfers" || e.Category == "Bank";
        }

        /// <summary>
        /// The entry's memo, with "xN" behind it when it stands for several entries,
        /// unless the memo already says it counts transactions.
        /// </summary>
        internal static string Memo(Entry e)
        {
            // With a memo of "Coffee" and a count of 3, this gives "Coffee x3".
            if (e.Count <= 1 || e.Memo.EndsWith("transactions")) return e.Memo;
            return $"{e.Memo} x{e.Count}";
        }

        /// <summary>The account holder's name, "You" if there is none.</summary>
        internal static string Holder()
        {
            try
            {
                // A lookup that throws also gives "You".
                return Player.Instance != null ? Player.Instance.GetCitizenName() : "You";
            }
            catch
            {
                return "You";
            }
        }

        internal static string Money(int amount)
        {
            string currency = CityControls.Instance?.cityCurrency ?? "";
            // The minus goes before the currency. With "$" as the currency and comma grouping,
            // -1500 gives "-$1,500".
            if (amount >= 0) return $"{currency}{amount:N0}";
            return $"-{currency}{-amount:N0}";
        }

        internal static string Signed(int amount)
        {
            if (amount < 0) return Money(amount);
            // Zero also gets a plus sign.
            return "+" + Money(amount);
        }

        internal static string Clock(float t)
        {
            return SessionData.Instance.GameTimeToClock12String(t, false);
        }

        internal static string Date(float t)
        {
            return SessionData.Instance.ShortDateString(t, false);
        }

        /// <summary>The weekday, capitalised, followed by the short date.</summary>
        internal static string LongDay(float t)
        {
            float time = 0f;
            SessionData.WeekDay weekDay = default;
            int date = 0;
            SessionData.Month month = default;
            int year = 0;
            SessionData.Instance.ParseTimeData(t, ref time, ref weekDay, ref date, ref month, ref year);
            string name = weekDay.ToString();
            // Only the first letter is raised. The rest of the weekday's enum name is kept as it
            // is.
            return $"{char.ToUpperInvariant(name[0])}{name.Substring(1)} {Date(t)}";
        }

        /// <summary>"today", "tomorrow", "yesterday" or the date, counted from the start of the current day.</summary>
        internal static string Day(float t, float now)
        {
            // Game time is counted in hours, so this is the start of the current day. With now
            // 100.5 and clock 4.5, midnight is 96: a time of 125 gives day 1 ("tomorrow") and 95
            // gives day -1 ("yesterday").
            float midnight = now - SessionData.Instance.decimalClock;
            switch (Mathf.FloorToInt((t - midnight) / 24f))
            {
                case 0: return "today";
                case 1: return "tomorrow";
                case -1: return "yesterday";
                default: return Date(t);
            }
        }

        internal enum Filter
        {
            All = 0,
            In = 1,
            Out = 2,
        }

        internal enum Tab
        {
            Account = 0,
            Statement = 1,
            Statistics = 2,
            Bills = 3,
            Accounts = 4,
        }
    }
}
