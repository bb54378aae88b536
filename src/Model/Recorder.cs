using HarmonyLib;

namespace Ledger.Model;

/// <summary>
/// Records every money change the game makes on the main account. The amount is what actually
/// moved, read from the money before and after, so a change of 0 records nothing; nothing is
/// recorded while a save loads.
/// </summary>
[HarmonyPatch(typeof(GameplayController), nameof(GameplayController.AddMoney))]
internal static class Recorder
{
    [HarmonyPrefix]
    private static void Prefix(GameplayController __instance, out int __state)
    {
        __state = __instance.money;
    }

    [HarmonyPostfix]
    private static void Postfix(GameplayController __instance, string reason, int __state)
    {
        if (Store.Loading) return;
        var moved = __instance.money - __state;
        if (moved == 0) return;

        // The label is asked on every charge, so a stale one is dropped even under a context.
        var label = Bank.TakeLabel(reason);
        var (category, memo, merge) = Bank.CurrentContext is { } context ? (context.category, context.memo, false)
            : label is { } l ? (l.category, l.memo, false)
            : Categories.Of(reason);
        Journal.Add(Bank.Main, moved, __instance.money, category, memo, reason ?? "", merge);
    }
}
