// LanguageLocalisation at work: a small English-to-German table as the translator, a context with
// fallbacks and protected names, and what comes out for strings, format strings, a form and its menus.
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using static DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport.LanguageLocalisation;

/// <summary>
/// Passing Force keeps the whole text in English, rather than mixing a translated frame with an
/// untranslated argument.
/// </summary>
static class Example
{
    /// <summary>
    /// Keys are the exact English texts, including '&amp;' access-key markers and {0} placeholders.
    /// "Settings" is not a key, so it reaches "Einstellungen" only through the fallback added in
    /// Main.
    /// </summary>
    static readonly Dictionary<string, string> German = new Dictionary<string, string>
    {
        { "Launcher Settings", "Einstellungen" }, { "{0} mods loaded", "{0} Mods geladen" }, { "Start {0}", "{0} starten" },
        { "Mod Launcher", "Mod-Starter" }, { "&Play", "&Spielen" }, { "&Open {0}", "{0} &öffnen" }, { "Hit & Run", "Hit & Run" },
        { "Opens the game", "Öffnet das Spiel" }, { "Show in {0}", "In {0} anzeigen" }, { "Windows Explorer", "Windows-Explorer" },
        { "Play {0} now", "Jetzt {0} spielen" }, { "&File", "&Datei" }, { "E&xit", "&Beenden" }, { "Copy", "Kopieren" },
    };

    // Force (an argument fell back) keeps the English text whole; Auto also tries the context's fallbacks;
    // a key missing from the table keeps the English text and marks the delayed item as fallen back.
    static string Translate(string text, bool control, bool format, Context context, BaseDelayedApply delayed, FallbackType fallback)
    {
        string result;
        if (fallback != FallbackType.Force)
        {
            // An exact match wins first. After that, under Auto, fallback keys are tried in the
            // order GetFallbacks yields them, and the first hit is returned.
            if (German.TryGetValue(text, out result)) return result;
            if (fallback == FallbackType.Auto)
                foreach (string key in context.GetFallbacks(text))
                    if (German.TryGetValue(key, out result)) return result;
        }
        if (delayed != null) delayed.FellBack = true;
        return text;
    }

    [STAThread]
    static void Main()
    {
        // ApplyCallback is static and shared by every context, so it must be set before the first
        // Apply call.
        ApplyCallback = Translate;
        var context = new Context();
        context.AddFallback("Settings", "Launcher Settings");
        context.AddFallback("{0} mod loaded", "{0} mods loaded");
        // Judging by the replacement test, a non-auto name is translated apart as an argument.
        // That lets "Start Mod Launcher" reach the "Start {0}" key.
        context.AddNonAutoReplacement("Mod Launcher");
        // Auto replacements protect names in controls and menus only. This lets the "Play Hit &
        // Run now" label match "Play {0} now".
        context.AddAutoReplacement("Hit & Run");
        Console.WriteLine("Apply \"Settings\":                   " + context.Apply("Settings"));
        Console.WriteLine("Apply \"Start Mod Launcher\":         " + context.Apply("Start Mod Launcher"));
        // With Auto, "{0} mod loaded" misses and then falls back to "{0} mods loaded", printing "1
        // Mods geladen". The NoFallback variant below passes None and prints "1 mod loaded".
        Console.WriteLine("ApplyFormat \"{0} mod loaded\":       " + context.ApplyFormat("{0} mod loaded", 1));
        Console.WriteLine("ApplyFormatNoFallback, the same:    " + context.ApplyFormatNoFallback("{0} mod loaded", 1));
        Console.WriteLine("ApplyControl \"&Play\":               " + context.ApplyControl("&Play"));
        Console.WriteLine("ApplyFormatControl \"&Open {0}\":     " + context.ApplyFormatControl("&Open {0}", "mods.ini"));
        // The argument has no key, so its DelayedApply is marked as fallen back. The format call
        // is then made with Force and prints "Start" plus the untranslated argument.
        Console.WriteLine("a name missing from the table:      " + context.ApplyFormat("Start {0}", new DelayedApply("Lucas' Mod", context)));

        using (var form = new Form { Text = "Mod Launcher" })
        using (var tip = new ToolTip())
        using (var menu = new ContextMenuStrip())
        {
            var play = new Button { Text = "&Play" };
            tip.SetToolTip(play, "Opens the game");
            form.Controls.AddRange(new Control[] { play, new Label { Text = "Show in Windows Explorer" }, new Label { Text = "Play Hit & Run now" } });
            var file = new ToolStripMenuItem("&File", null, new ToolStripMenuItem("E&xit"));
            menu.Items.Add("Copy");
            // Walks the form and its controls, translating each text and any tooltip the ToolTip
            // holds for that control.
            context.Apply(form, tip);
            context.Apply(file);
            context.Apply(menu);
            Console.WriteLine("form: " + form.Text);
            foreach (Control control in form.Controls)
                Console.WriteLine("  " + control.GetType().Name + ": " + control.Text + (tip.GetToolTip(control) != "" ? " (tooltip: " + tip.GetToolTip(control) + ")" : ""));
            Console.WriteLine("menu: " + file.Text + " > " + file.DropDownItems[0].Text);
            Console.WriteLine("context menu: " + menu.Items[0].Text);
        }
    }
}
