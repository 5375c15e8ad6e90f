/*
 * Tests LanguageLocalisation against a French table through a recording translator. The
 * constructor installs a static ApplyCallback that logs each call as text|control|format|fallback,
 * and Dispose swaps in an identity callback. Since xUnit builds a new instance per test, each test
 * starts with an empty log. Each test applies contexts, controls or menus, then checks both the
 * results and the exact log. The log fixes which calls run with Auto, None or Force and with which
 * flags set.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Xunit;
using DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport;
using static DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport.LanguageLocalisation;

public class LanguageLocalisationTests : System.IDisposable
{
    /// <summary>
    /// "Start" maps to a long text so that the button's resizing can be measured.
    /// </summary>
    static readonly Dictionary<string, string> French = new Dictionary<string, string>
    {
        { "Hello", "Bonjour" }, { "{0} files", "{0} fichiers" }, { "&Open", "&Ouvrir" }, { "&Save {0}", "&Enregistrer {0}" },
        { "Start", "Démarrer le jeu et charger tous les mods" }, { "Open the game", "Ouvrir le jeu" }, { "Name", "Nom" },
        { "&File", "&Fichier" }, { "E&xit", "&Quitter" }, { "Copy", "Copier" }, { "Mod Launcher", "Lanceur de mods" },
        { "Run {0}", "Lancer {0}" }, { "Run {0} in {1}", "Lancer {0} dans {1}" }, { "Open Mod Launcher", "Ouvrir le lanceur" },
    };
    readonly List<string> Calls = new List<string>();

    // A translator as a user writes one: Force keeps the text as is; Auto also tries the context's fallbacks;
    // a missing key marks the delayed item as fallen back.
    public LanguageLocalisationTests()
    {
        ApplyCallback = (s, control, format, context, delayed, fallback) =>
        {
            Calls.Add(s + "|" + control + "|" + format + "|" + fallback);
            string t;
            if (fallback == FallbackType.Force) return s;
            if (French.TryGetValue(s, out t)) return t;
            if (fallback == FallbackType.Auto)
                foreach (string key in context.GetFallbacks(s))
                    if (French.TryGetValue(key, out t)) return t;
            if (delayed != null) delayed.FellBack = true;
            return s;
        };
    }

    /// <summary>
    /// Resets the shared static callback so nothing later writes into this instance's Calls list.
    /// </summary>
    public void Dispose() { ApplyCallback = (s, c, f, x, d, t) => s; }

    [Fact]
    public void StringsAndFormatsThroughAContextChain()
    {
        var parent = new Context();
        parent.AddFallback("Hi", "Hello");
        var child = new Context(parent);
        child.AddFallback("{0} file", "{0} files");
        child.AddFallback("&Save {0} now", "&Save {0}");
        Assert.Equal("Bonjour", child.Apply("Hi"));
        Assert.Equal("1 fichiers", child.ApplyFormat("{0} file", 1));
        // NoFallback passes None, so "{0} file" finds no key and is formatted as "1 file".
        Assert.Equal("1 file", child.ApplyFormatNoFallback("{0} file", 1));
        Assert.Equal("&Ouvrir", child.ApplyControl("&Open"));
        Assert.Equal("&Enregistrer a.p3d", child.ApplyFormatControl("&Save {0} now", "a.p3d"));
        Assert.Equal("&Save a.p3d now", child.ApplyFormatControlNoFallback("&Save {0} now", "a.p3d"));
        Assert.Equal("2 fichiers", LanguageLocalisation.ApplyFormat("{0} files", 2));
        // There is one callback per apply, with the control and format flags set by the method
        // variant. Arguments such as 1 or "a.p3d" never appear, so plain arguments are not sent to
        // the translator.
        Assert.Equal(new[] { "Hi|False|False|Auto", "{0} file|False|True|Auto", "{0} file|False|True|None", "&Open|True|False|Auto",
            "&Save {0} now|True|True|Auto", "&Save {0} now|True|True|None", "{0} files|False|True|Auto" }, Calls);
    }

    [Fact]
    public void ControlTreeWithToolTipListColumnsAndAccessibleName()
    {
        using (var form = new Form { Text = "Hello" })
        using (var tip = new ToolTip())
        {
            var label = new Label { Text = "&Open" };
            var box = new TextBox { Text = "&Open", AccessibleName = "Name" };
            // Right starts at 100 + 75 = 175. After "Start" becomes a long text, the width exceeds
            // 95 while Right stays 175, so the right-anchored button grows leftward.
            var button = new Button { Text = "Start", Left = 100, Width = 75, Anchor = AnchorStyles.Top | AnchorStyles.Right };
            var list = new ListView();
            list.Columns.Add("Name");
            form.Controls.AddRange(new Control[] { label, box, button, list, new Panel() });
            tip.SetToolTip(button, "Open the game");
            Assert.True(LanguageLocalisation.Apply(form, tip));
            Assert.Equal(new[] { "Bonjour", "&Ouvrir", "&Ouvrir", "Nom", "Nom", "Ouvrir le jeu" },
                new[] { form.Text, label.Text, box.Text, box.AccessibleName, list.Columns[0].Text, tip.GetToolTip(button) });
            Assert.True(button.Width > 95);
            Assert.Equal(175, button.Right);
            // The label's and the text box's "&Open" reach the translator with different control
            // flags.
            Assert.Contains("&Open|True|False|Auto", Calls);
            Assert.Contains("&Open|False|False|Auto", Calls);
            // Empty texts, such as the Panel's, are never sent to the callback.
            Assert.DoesNotContain(Calls, c => c.StartsWith("|"));
            Assert.False(LanguageLocalisation.Apply(new Button { Text = "Copy" }, null));
        }
    }

    [Fact]
    public void ToolStripItemWithSubItems()
    {
        var file = new ToolStripMenuItem("&File", null, new ToolStripMenuItem("E&xit"));
        LanguageLocalisation.Apply(file);
        Assert.Equal("&Fichier", file.Text);
        Assert.Equal("&Quitter", file.DropDownItems[0].Text);
        Assert.Equal(new[] { "&File|True|False|Auto", "E&xit|True|False|Auto" }, Calls);
    }

    [Fact]
    public void ContextMenuStripItems()
    {
        using (var menu = new ContextMenuStrip())
        {
            menu.Items.Add("Copy");
            menu.Items.Add(new ToolStripMenuItem("&File", null, new ToolStripMenuItem("Run Mod Launcher")));
            new Context().Apply(menu);
            Assert.Equal("Copier", menu.Items[0].Text);
            // "Run Mod Launcher" has no key. As the replacement test shows, menus translate the
            // name apart and use the "Run {0}" key.
            Assert.Equal("Lancer Lanceur de mods", ((ToolStripMenuItem)menu.Items[1]).DropDownItems[0].Text);
        }
    }

    [Fact]
    public void DelayedApplyTranslatesOnFirstUseAndKeepsTheResult()
    {
        var context = new Context();
        var text = new DelayedApply("Hello", context);
        var control = new DelayedApplyControl("&Open", context);
        // Building delayed items calls nothing; translation waits for ToString.
        Assert.Empty(Calls);
        Assert.Equal("Bonjour", text.ToString());
        // The second ToString adds no log entry, so the first result is kept.
        Assert.Equal("Bonjour", text.ToString());
        Assert.Equal("&Ouvrir", control.ToString());
        Assert.Equal(new[] { "Hello|False|False|Auto", "&Open|True|False|Auto" }, Calls);
    }

    [Fact]
    public void LayoutHelpersKeepTheMarginsAsGaps()
    {
        var from = new Panel { Left = 100, Width = 50, Margin = new Padding(3) };
        var to = new Panel { Left = 300, Width = 50, Margin = new Padding(5) };
        var what = new Panel { Width = 20, Margin = new Padding(2) };
        // The gap is the sum of both margins: 100 - 20 - (3 + 2) = 75. PutToTheRightOf gives 150 +
        // 5 = 155.
        PutToTheLeftOf(what, from);
        Assert.Equal(75, what.Left);
        PutToTheRightOf(what, from);
        Assert.Equal(155, what.Left);
        StretchBetween(what, from, to);
        // The right edge is 300 - (2 + 5) = 293, so the width is 293 - 155 = 138. The vertical
        // padding below is likewise 2 + 5 = 7.
        Assert.Equal(new[] { 155, 138 }, new[] { what.Left, what.Width });
        Assert.Equal(7, GetPaddingBetweenY(what, to));
    }

    [Fact]
    public void FallbacksComeNewestFirstThenFromTheParents()
    {
        var parent = new Context();
        parent.AddFallback("a", "p");
        var child = new Context(parent);
        child.AddFallback("a", "c1");
        child.AddFallback("a", "c2");
        child.AddFallback("a", "c1");
        // Re-adding "c1" neither duplicates it nor moves it ahead of "c2". The parent's fallbacks
        // follow the child's.
        Assert.Equal(new[] { "c2", "c1", "p" }, child.GetFallbacks("a"));
        // An unknown text yields an empty sequence.
        Assert.Empty(parent.GetFallbacks("b"));
    }

    [Fact]
    public void ReplacedNamesAreTranslatedApartAndTheOriginalIsAFallback()
    {
        var context = new Context(new Context());
        context.AddNonAutoReplacement("Mod Launcher");
        // The name is pulled out as a second argument, turning the text into the "Run {0} in {1}"
        // key.
        Assert.Equal("Lancer a.p3d dans Lanceur de mods", context.ApplyFormat("Run {0} in Mod Launcher", "a.p3d"));
        Assert.Equal("Lanceur de mods", context.Apply("Mod Launcher"));
        Assert.Equal("Ouvrir le lanceur", context.Apply("Open Mod Launcher"));
        // The name-replaced form "Open {0}" is the primary key and the original text is only a
        // fallback. With None, "Open {0}" misses and only the name gets translated.
        Assert.Equal("Open Lanceur de mods", context.ApplyFormatNoFallback("Open Mod Launcher"));
        // Auto replacements (the main context's names) protect names in controls and menus only.
        Assert.Equal("Run Mod Launcher", LanguageLocalisation.Apply("Run Mod Launcher"));
        var label = new Label { Text = "Run Mod Launcher" };
        LanguageLocalisation.Apply(label, null);
        Assert.Equal("Lancer Lanceur de mods", label.Text);
    }

    [Fact]
    public void AMissingKeyKeepsTheTextAndAFallenBackArgumentForcesTheFormat()
    {
        var context = new Context();
        Assert.Equal("Goodbye", context.Apply("Goodbye"));
        var missing = new DelayedApply("Goodbye", context);
        // The missing argument sets FellBack, which makes the outer call use Force and keeps "{0}
        // files" in English.
        Assert.Equal("Goodbye files", context.ApplyFormat("{0} files", missing));
        Assert.True(missing.FellBack);
        Assert.Equal("{0} files|False|True|Force", Calls[Calls.Count - 1]);
    }
}
