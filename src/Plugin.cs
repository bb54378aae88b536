using BepInEx;
using BepInEx.Configuration;
using BepInEx.Logging;
using BepInEx.Unity.IL2CPP;
using Il2CppInterop.Runtime.Injection;
using Ledger.Cruncher;
using Ledger.Desk;
using Ledger.Model;

namespace Ledger;

/// <summary>
/// A bank for Cruncher, kept out of the way the way a city bank is: the balance
/// sits where AddMoney left it, and this mod never stops money being spent or
/// taken (GameplayController owns all of that, and it can be negative). It
/// remembers what happened and to what, shows a statement, and shows the bills.
///
/// <para>
/// Other mods build on it through Ledger.Bank and nothing else: charges, the
/// mod's own accounts, and bills of their own. New vanilla loans will appear
/// without this mod changing at all, because they are GameplayController data.
/// </para>
/// </summary>
[BepInPlugin("melvaro.ledger", "Ledger", "1.0.0")]
[BepInDependency("Venomaus.SOD.Common", BepInDependency.DependencyFlags.HardDependency)]
[BepInDependency("melvaro.cruncherlistfix", BepInDependency.DependencyFlags.HardDependency)]
public class Plugin : BasePlugin
{
    /// <summary>
    /// Assigned first in Load, before anything else can log.
    /// </summary>
    public static ManualLogSource Log { get; private set; }
    public static Settings Cfg { get; private set; }

    /// <summary>
    /// Cfg must exist before anything calls Debug. The BankApp type must be registered with Il2Cpp
    /// before anything creates one. Patches go in last, once the rest is set up.
    /// </summary>
    public override void Load()
    {
        Log = base.Log;
        Cfg = new Settings(base.Config);

        ClassInjector.RegisterTypeInIl2Cpp<BankApp>();

        Store.Hook();
        StatementDesk.Install();
        new HarmonyLib.Harmony("melvaro.ledger").PatchAll();

        Log.LogInfo("Ledger 1.0.0 loaded.");
    }

    /// <summary>
    /// Reads Cfg, so calling this before Load has run throws.
    /// </summary>
    internal static void Debug(string message)
    {
        if (Cfg.DebugLogging.Value) Log.LogInfo(message);
    }
}

public class Settings
{
    public readonly ConfigEntry<int> StatementFee;
    /// <summary>
    /// Journal.Fold multiplies this by 24 game hours: 14 folds everything older than 336 hours.
    /// </summary>
    public readonly ConfigEntry<int> KeepDays;
    public readonly ConfigEntry<int> TransferStep;
    public readonly ConfigEntry<Look> Look;
    public readonly ConfigEntry<bool> DebugLogging;

    public Settings(ConfigFile config)
    {
        StatementFee = config.Bind("Bank", "StatementFee", 5,
            "What a City Hall clerk charges for a printed statement. The fee shows up on that same statement.");

        KeepDays = config.Bind("Bank", "KeepDays", 14,
            "For how many in-game days the statement keeps every transaction. Older ones are folded into one line per day and category.");

        TransferStep = config.Bind("Bank", "TransferStep", 50,
            "How much one press of Deposit or Withdraw moves between your account and a bill account.");

        Look = config.Bind("Display", "Look", Cruncher.Look.Retro,
            "How the Ledger app looks. System: inside the game's own window, like Vacuum Mail. " +
            "Retro: the same layout in its own green window. Modern: a big banking screen with a side menu and cards. " +
            "Takes effect the next time you open the app.");

        DebugLogging = config.Bind("Debug", "DebugLogging", false, "Log every recorded transaction.");
    }
}
