using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Ledger.Cruncher;
using Ledger.Model;
using UnityEngine;
using Xunit;

// The plug-in keeps global state and its patches go in once, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Ledger.Tests;

/// <summary>
/// Does what the loader and the game do, once per test process: a config file in the working
/// folder, the plug-in created and loaded, the game booted and the main menu run.
/// </summary>
internal static class Loader
{
    private static bool _loaded;

    internal static void Start()
    {
        if (_loaded) return;
        _loaded = true;

        var folder = Path.Combine(Path.GetTempPath(), "ledger-tests-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        Environment.CurrentDirectory = folder;
        // Not the default fee of 5, so a 7 on the statement shows the file was read.
        File.WriteAllText("melvaro.ledger.cfg", "[Bank]\nStatementFee = 7\n");
        // Amounts are written in the current culture: the tests read them as "$1,500".
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
        Game.SavesFolder = Path.Combine(folder, "saves");
        Directory.CreateDirectory(Game.SavesFolder);
        AppDomain.CurrentDomain.ProcessExit += (_, _) =>
        {
            try { Directory.Delete(folder, true); }
            catch (IOException) { }
        };

        new Plugin().Load();
        Game.Boot();
        Loop.Run();
    }
}

/// <summary>Every test starts a new game with $500 at nine in the morning of the first day.</summary>
public abstract class Play : IDisposable
{
    private readonly List<GameObject> _made = new();

    protected Play()
    {
        Loader.Start();
        Plugin.Cfg.Look.Value = Look.Retro;
        Game.NewGame("Sam Archer", 500);
    }

    public void Dispose()
    {
        foreach (var go in _made) UnityEngine.Object.Destroy(go);
        Loop.Run();
    }

    /// <summary>A money change the way the game makes one.</summary>
    protected static void Money(int amount, string reason) => GameplayController.Instance.AddMoney(amount, true, reason);

    protected static void Hours(float hours) => SessionData.Instance.gameTime += hours;

    protected static List<Entry> Main => Bank.Statement.Where(e => e.Account == Bank.Main).ToList();

    /// <summary>Kept until the test ends, then destroyed.</summary>
    protected T Made<T>(T thing) where T : Component
    {
        _made.Add(thing.gameObject);
        return thing;
    }

    protected ComputerController Computer(Human who) => Made(Game.Computer(who));

    /// <summary>The player's computer with the app opened from its desktop icon, in that look.</summary>
    protected ComputerController OpenLedger(Look look)
    {
        Plugin.Cfg.Look.Value = look;
        var computer = Computer(Player.Instance);
        Click(computer, BankAppInstaller.Label);
        return computer;
    }

    /// <summary>What the screen shows after a frame, one row a line.</summary>
    protected static string Screen(Component shown)
    {
        Loop.Run();
        return string.Join("\n", ScreenReader.Read(shown.transform));
    }

    /// <summary>Clicks what the screen shows after a frame.</summary>
    protected static void Click(Component shown, string text)
    {
        Loop.Run();
        Assert.True(ScreenReader.Click(shown.transform, text), $"nothing on the screen reads '{text}'");
    }
}
