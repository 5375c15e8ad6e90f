/*
 * Localises user-interface strings and Windows Forms control trees by passing each string through
 * the replaceable static ApplyCallback, together with a Context that carries fallback strings and
 * protected phrases. Contexts form a chain to a root MainContext, and every lookup merges the
 * current context's entries ahead of its ancestors'. Before the callback runs, any protected
 * phrase found inside a string is cut out into a numbered placeholder and carried as a lazily
 * translated DelayedApply argument, and the rest is translated as a format string. Control and
 * menu walkers rewrite text, tooltips, column headers and accessible names, widening changed
 * buttons. Static helpers position controls using their margins.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Text;
using System.Globalization;
using System.Collections.Generic;

namespace DalnoZo.Radical.Simpsons.HitAndRun.ModLauncherSupport
{
    public class LanguageLocalisation
    {
        /// <summary>
        /// Signature of the translation hook: the text, whether it is control text, whether it is a
        /// format string, the context to consult, the delayed substitution being resolved (if any)
        /// and how fallback should be handled.
        /// </summary>
        public delegate string ApplyDelegate(string String, bool Control, bool Format, Context Context, BaseDelayedApply DelayedApply, FallbackType FallbackType);

        /// <summary>
        /// Default hook returns the text unchanged, so until it is reassigned every Apply method
        /// passes strings through and the format variants reduce to plain string.Format.
        /// </summary>
        public static ApplyDelegate ApplyCallback = (_String, _Control, _Format, _Context, _DelayedApply, _FallbackType) => _String;

        /// <summary>
        /// Chosen per call: ApplyFormat variants pick Force when a delayed substitution reported
        /// FellBack, otherwise Auto or None from their Fallback flag; plain Apply and ApplyControl
        /// calls always pass Auto.
        /// </summary>
        public enum FallbackType
        {
            Auto,
            Force,
            None
        }

        public class Context
        {
            /// <summary>
            /// Null only for the root context; the lookups below walk up through this chain.
            /// </summary>
            private readonly Context ParentContext;

            /// <summary>
            /// Maps a source string to alternative strings, the most recently added first because
            /// AddFallback inserts at index 0.
            /// </summary>
            private readonly Dictionary<string, List<string>> Fallbacks = new Dictionary<string, List<string>>();

            /// <summary>
            /// Phrases split out when walking controls and tool strip items; NonAutoReplacements
            /// serves the same role for the string-based Apply methods.
            /// </summary>
            private readonly List<string> AutoReplacements = new List<string>();
            private readonly List<string> NonAutoReplacements = new List<string>();

            /// <summary>
            /// Matches placeholders such as {3}, capturing the digits; format specifiers like
            /// {0:N2} are not matched.
            /// </summary>
            private static Regex SubstitutionRegex = new Regex(@"{(\d+)}");

            public Context(Context ParentContext)
            {
                this.ParentContext = ParentContext;
            }

            /// <summary>
            /// A context built without a parent chains to MainContext, so it sees the global auto
            /// replacements.
            /// </summary>
            public Context()
                : this(MainContext)
            {
            }

            /// <summary>
            /// Appends this context's entries before the parent's, so nearer contexts take priority
            /// in the resulting list.
            /// </summary>
            private void GetFallbacks(string From, List<string> Fallbacks)
            {
                List<string> Fallbacks_From;
                if (this.Fallbacks.TryGetValue(From, out Fallbacks_From))
                {
                    Fallbacks.AddRange(Fallbacks_From);
                }
                if (ParentContext != null)
                {
                    ParentContext.GetFallbacks(From, Fallbacks);
                }
            }

            public List<string> GetFallbacks(string From)
            {
                List<string> Result = new List<string>();
                GetFallbacks(From, Result);
                return Result;
            }

            /// <summary>
            /// Adding an existing pair is ignored, leaving its position unchanged; a new one goes
            /// to the front.
            /// </summary>
            public void AddFallback(string From, string To)
            {
                List<string> Fallbacks_From;
                if (!Fallbacks.TryGetValue(From, out Fallbacks_From))
                {
                    Fallbacks_From = new List<string>();
                    Fallbacks.Add(From, Fallbacks_From);
                }
                if (!Fallbacks_From.Contains(To))
                {
                    Fallbacks_From.Insert(0, To);
                }
            }

            /// <summary>
            /// Same child-first merge as the fallback lookup; duplicates across levels are kept.
            /// </summary>
            private void GetAutoReplacements(List<string> Replacements)
            {
                Replacements.AddRange(AutoReplacements);               
                if (ParentContext != null)
                {
                    ParentContext.GetAutoReplacements(Replacements);
                }
            }

            private List<string> GetAutoReplacements()
            {
                List<string> Result = new List<string>();
                GetAutoReplacements(Result);
                return Result;
            }

            public void AddAutoReplacement(string Replacement)
            {
                AutoReplacements.Add(Replacement);
            }

            private void GetNonAutoReplacements(List<string> Replacements)
            {
                Replacements.AddRange(NonAutoReplacements);
                if (ParentContext != null)
                {
                    ParentContext.GetNonAutoReplacements(Replacements);
                }
            }

            private List<string> GetNonAutoReplacements()
            {
                List<string> Result = new List<string>();
                GetNonAutoReplacements(Result);
                return Result;
            }

            public void AddNonAutoReplacement(string Replacement)
            {
                NonAutoReplacements.Add(Replacement);
            }

            /// <summary>
            /// Returns one past the highest placeholder number, so "{0} and {2}" gives 3 and a
            /// string with no placeholders gives 0; placeholders added for replacements then cannot
            /// clash with existing ones.
            /// </summary>
            private int GetNextSubstitutionIndex(string Format)
            {
                int Result = -1;
                foreach (Match Match in SubstitutionRegex.Matches(Format))
                {
                    int Current = int.Parse(Match.Groups[1].Value);
                    if (Current > Result)
                    {
                        Result = Current;
                    }
                }
                return Result + 1;
            }

            /// <summary>
            /// Returns null when nothing was replaced, letting callers fall through to the
            /// callback. Example with replacement "Mod Launcher" and first index 0: "Open Mod
            /// Launcher now" becomes format "Open {0} now" with a DelayedApply for the phrase
            /// appended after any caller substitutions, and the original string registered as that
            /// format's fallback.
            /// </summary>
            private string ApplyReplacements(string String, bool Control, List<string> Replacements, bool Fallback, int FirstReplacementSubstitutionIndex = 0, object[] Substitutions = null)
            {
                if ((Replacements != null) && (Replacements.Count > 0))
                {
                    StringBuilder InitialResult = new StringBuilder();
                    int Index = 0;
                    int ReplacementsCount = 0;
                    List<object> SubstitutionsList = new List<object>();
                    if (Substitutions != null)
                    {
                        SubstitutionsList.AddRange(Substitutions);
                    }
                    while (true)
                    {
                        int ReplacementIndex = -1;
                        string Replacement = null;
                        // The replacement chosen is the first one, in list order, that occurs at
                        // or after Index, not necessarily the one nearest to Index.
                        foreach (string This in Replacements)
                        {
                            Replacement = This;
                            ReplacementIndex = String.IndexOf(Replacement, Index);
                            if (ReplacementIndex != -1)
                            {
                                break;
                            }
                        }
                        if (ReplacementIndex == -1)
                        {
                            InitialResult.Append(String.Substring(Index));
                            break;
                        }
                        else if ((ReplacementIndex == 0) && (Replacement.Length == String.Length))
                        {
                            return Apply(String, null, null);
                        }
                        else
                        {
                            InitialResult.Append(String.Substring(Index, ReplacementIndex - Index));
                            InitialResult.Append("{" + (FirstReplacementSubstitutionIndex + ReplacementsCount).ToString(CultureInfo.InvariantCulture) + "}");
                            Index = ReplacementIndex + Replacement.Length;
                            ReplacementsCount++;
                            // Uses the single-argument constructor, so the phrase is resolved
                            // against MainContext when its ToString runs.
                            SubstitutionsList.Add(new DelayedApply(Replacement));
                        }
                    }
                    if (ReplacementsCount > 0)
                    {
                        string Format = InitialResult.ToString();
                        // A child context holds the format-to-original fallback, so the original
                        // wording stays reachable while the parent chain is still consulted;
                        // passing null replacements stops the format from being split again.
                        Context Context = new Context(this);
                        Context.AddFallback(Format, String);
                        return Context.ApplyFormat(Format, Control, null, Fallback, SubstitutionsList.ToArray());
                    }
                }
                return null;
            }

            /// <summary>
            /// Split first; only if no replacement occurred does the unsplit string reach the
            /// callback as non-control, non-format text.
            /// </summary>
            private string Apply(string String, List<string> Replacements, BaseDelayedApply DelayedApply = null)
            {
                string Result = ApplyReplacements(String, false, Replacements, true);
                if (Result != null)
                {
                    return Result;
                }
                else
                {
                    return ApplyCallback(String, false, false, this, DelayedApply, FallbackType.Auto);
                }
            }

            public string Apply(string String, BaseDelayedApply DelayedApply = null)
            {
                return Apply(String, GetNonAutoReplacements(), DelayedApply);
            }

            /// <summary>
            /// Calling ToString forces each delayed substitution to be produced, so its FellBack
            /// flag is read only after resolution; the first that fell back makes the whole format
            /// use FallbackType.Force.
            /// </summary>
            private bool AnySubstitutionsFallBack(object[] args)
            {
                foreach (object Obj in args)
                {
                    if (Obj is BaseDelayedApply)
                    {
                        var DelayedApply = (BaseDelayedApply)Obj;

                        // Get the string
                        DelayedApply.ToString();

                        if (DelayedApply.FellBack)
                        {
                            // This substitution fell back
                            return true;
                        }
                    }
                }
                
                return false;
            }

            /// <summary>
            /// Replacement placeholders are numbered from GetNextSubstitutionIndex(format) so the
            /// caller's args keep their positions; if nothing was replaced, the format is
            /// translated by the callback and then filled with args.
            /// </summary>
            private string ApplyFormat(string format, bool Control, List<string> Replacements, bool Fallback, params object[] args)
            {
                if ((Replacements != null) && (Replacements.Count > 0))
                {
                    string Result = ApplyReplacements(format, Control, Replacements, Fallback, GetNextSubstitutionIndex(format), args);
                    if (Result != null)
                    {
                        return Result;
                    }
                }
                return string.Format(ApplyCallback(format, Control, true, this, null, AnySubstitutionsFallBack(args) ? FallbackType.Force : Fallback ? FallbackType.Auto : FallbackType.None), args);
            }

            public string ApplyFormat(string format, params object[] args)
            {
                return ApplyFormat(format, false, GetNonAutoReplacements(), true, args);
            }

            /// <summary>
            /// Same as ApplyFormat except that, unless a substitution fell back, the callback
            /// receives FallbackType.None instead of Auto.
            /// </summary>
            public string ApplyFormatNoFallback(string format, params object[] args)
            {
                return ApplyFormat(format, false, GetNonAutoReplacements(), false, args);
            }

            /// <summary>
            /// Control counterpart of the string Apply above: the callback receives Control = true.
            /// </summary>
            private string ApplyControl(string String, List<string> Replacements, BaseDelayedApply DelayedApply = null)
            {
                string Result = ApplyReplacements(String, true, Replacements, true);
                if (Result != null)
                {
                    return Result;
                }
                else
                {
                    return ApplyCallback(String, true, false, this, DelayedApply, FallbackType.Auto);
                }
            }

            public string ApplyControl(string String, BaseDelayedApply DelayedApply = null)
            {
                return ApplyControl(String, GetNonAutoReplacements(), DelayedApply);
            }

            /// <summary>
            /// Always uses the non-auto replacement list of this context chain; the Fallback flag
            /// selects Auto or None exactly as in ApplyFormat.
            /// </summary>
            private string ApplyFormatControl(string format, bool Fallback, params object[] args)
            {
                List<string> Replacements = GetNonAutoReplacements();
                if (Replacements.Count > 0)
                {
                    string Result = ApplyReplacements(format, true, Replacements, Fallback, GetNextSubstitutionIndex(format), args);
                    if (Result != null)
                    {
                        return Result;
                    }
                }
                return string.Format(ApplyCallback(format, true, true, this, null, AnySubstitutionsFallBack(args) ? FallbackType.Force : Fallback ? FallbackType.Auto : FallbackType.None), args);
            }

            public string ApplyFormatControl(string format, params object[] args)
            {
                return ApplyFormatControl(format, true, args);
            }

            public string ApplyFormatControlNoFallback(string format, params object[] args)
            {
                return ApplyFormatControl(format, false, args);
            }

            /// <summary>
            /// Empty text returns at once without reaching the callback. Otherwise replacements are
            /// tried first; failing that, the text is translated as control or plain text with no
            /// further splitting.
            /// </summary>
            private string ApplyAuto(string String, bool Control, List<string> Replacements)
            {
                if (string.Equals(String, "", StringComparison.Ordinal))
                {
                    return "";
                }
                else
                {
                    string Result = String;
                    string ApplyReplacementsResult = ApplyReplacements(Result, Control, Replacements, true);
                    if (ApplyReplacementsResult != null)
                    {
                        Result = ApplyReplacementsResult;
                    }
                    else if (Control)
                    {
                        Result = ApplyControl(Result, null, null);
                    }
                    else
                    {
                        Result = Apply(Result, null, null);
                    }
                    return Result;
                }
            }

            /// <summary>
            /// Only labels and button-like controls that honour '&amp;' mnemonics are treated as
            /// control text; every other control is translated as plain text.
            /// </summary>
            private static bool UsesMnemonic(Control Control)
            {
                if (Control is Label)
                {
                    return ((Label)Control).UseMnemonic;
                }
                else if (Control is ButtonBase)
                {
                    return ((ButtonBase)Control).UseMnemonic;
                }
                else
                {
                    return false;
                }
            }

            /// <summary>
            /// Walks the control and all descendants, translating tooltip, text, list view column
            /// headers and accessible name. Returns true if any button in the tree was resized, so
            /// callers can re-lay out.
            /// </summary>
            private bool Apply(Control Control, ToolTip ToolTip, List<string> Replacements)
            {
                bool Result = false;

                if (ToolTip != null)
                {
                    string OldToolTip, NewToolTip;

                    OldToolTip = ToolTip.GetToolTip(Control);
                    NewToolTip = ApplyAuto(OldToolTip, false, Replacements);
                    // The tooltip is set again only when its text actually changed.
                    if (!string.Equals(NewToolTip, OldToolTip, StringComparison.Ordinal))
                    {
                        ToolTip.SetToolTip(Control, NewToolTip);
                    }
                }

                string OldText, NewText;

                OldText = Control.Text;            
                NewText = ApplyAuto(OldText, UsesMnemonic(Control), Replacements);
                Control.Text = NewText;

                // Unchanged buttons keep their size; only changed text is measured.
                if ((Control is Button) && !string.Equals(OldText, NewText, StringComparison.Ordinal))
                {
                    using (Graphics Graphics = Control.CreateGraphics())
                    {
                        StringFormat Format = new StringFormat();
                        // Measuring with HotkeyPrefix.Show makes the width account for the
                        // displayed text with mnemonic markers handled rather than counting each
                        // '&' as a character.
                        Format.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show;

                        SizeF TextSize = Graphics.MeasureString(NewText, Control.Font, new SizeF(0, 0), Format);
                        Format.Dispose();

                        int OldWidth, TightWidth, PaddedWidth, MinimumWidth;

                        OldWidth = Control.Width;
                        // Example: measured width 100.4 rounds to 100, giving tight 110 and padded
                        // 120; since 75 < 110 the button becomes 120 wide. With width 40, tight is
                        // 50, so the button stays at the 75 minimum.
                        TightWidth = (int)Math.Round(TextSize.Width) + 2 * 5;
                        PaddedWidth = (int)Math.Round(TextSize.Width) + 2 * 10;
                        MinimumWidth = 75;

                        if (MinimumWidth < TightWidth)
                        {
                            MinimumWidth = PaddedWidth;
                        }

                        if (MinimumWidth != OldWidth)
                        {
                            Control.Width = MinimumWidth;
                            // Right-anchored buttons shift left by the growth to keep their right
                            // edge; buttons anchored neither left nor right shift by half to stay
                            // centred; left-anchored buttons keep their left edge.
                            if ((Control.Anchor & AnchorStyles.Right) != 0)
                            {
                                Control.Left += OldWidth - MinimumWidth;
                            }
                            else if ((Control.Anchor & AnchorStyles.Left) == 0)
                            {
                                Control.Left += (OldWidth - MinimumWidth) / 2;
                            }
                            Result = true;
                        }
                    }
                }

                // Every child is visited even after one reports a resize, so the whole tree is
                // always translated.
                foreach (Control Child in Control.Controls)
                {
                    if (Apply(Child, ToolTip, Replacements))
                    {
                        Result = true;
                    }
                }

                if (Control is ListView)
                {
                    ListView ListView = (ListView)Control;
                    foreach (ColumnHeader ColumnHeader in ListView.Columns)
                    {
                        ColumnHeader.Text = ApplyAuto(ColumnHeader.Text, false, Replacements);
                    }
                }

                // A null accessible name is left alone; an empty one returns empty through
                // ApplyAuto.
                if (Control.AccessibleName != null)
                {
                    Control.AccessibleName = ApplyAuto(Control.AccessibleName, false, Replacements);
                }

                return Result;
            }

            /// <summary>
            /// The auto replacement list is collected once here and shared by the whole recursive
            /// walk.
            /// </summary>
            public bool Apply(Control Control, ToolTip ToolTip)
            {
                return Apply(Control, ToolTip, GetAutoReplacements());
            }

            /// <summary>
            /// Menu items are translated as control text; nested drop-down items are visited
            /// recursively.
            /// </summary>
            private void Apply(ToolStripItem ToolStripItem, List<string> Replacements)
            {
                ToolStripItem.Text = ApplyAuto(ToolStripItem.Text, true, GetAutoReplacements()/* Need to get the replacements again, because the first GetAutoReplacements() might be too early */);
                if (ToolStripItem is ToolStripMenuItem)
                {
                    var Menu = (ToolStripMenuItem)ToolStripItem;
                    foreach (ToolStripItem Current in Menu.DropDownItems)
                    {
                        Apply(Current, Replacements);
                    }
                }
            }

            public void Apply(ToolStripItem ToolStripItem)
            {
                Apply(ToolStripItem, GetAutoReplacements());
            }

            /// <summary>
            /// Each top-level item is translated, and its submenus through the recursion above.
            /// </summary>
            public void Apply(ContextMenuStrip ContextMenuStrip)
            {
                List<string> Replacements = GetAutoReplacements();
                foreach (ToolStripItem ToolStripItem in ContextMenuStrip.Items)
                {
                    Apply(ToolStripItem, Replacements);
                }
            }
        }

        /// <summary>
        /// Holds a string whose translation is produced on the first ToString call and cached in
        /// String2; this lets a substitution be passed to string.Format and translated only when it
        /// is actually formatted.
        /// </summary>
        public abstract class BaseDelayedApply
        {
            public readonly string String;

            protected readonly Context Context;

            protected string String2 = null;

            /// <summary>
            /// Read by AnySubstitutionsFallBack after ToString; the shown classes only initialise
            /// it to false.
            /// </summary>
            public bool FellBack = false;

            protected abstract void ToStringInternal();

            /// <summary>
            /// A null String2 means not yet produced, so ToStringInternal runs to fill it.
            /// </summary>
            public override string ToString()
            {
                if (String2 == null)
                {
                    ToStringInternal();
                }

                return String2;
            }

            public BaseDelayedApply(string String, Context Context)
            {
                this.String = String;
                this.Context = Context;
            }
        }

        /// <summary>
        /// Resolves as plain text through Context.Apply, passing itself so the callback knows which
        /// delayed substitution it is resolving.
        /// </summary>
        public class DelayedApply : BaseDelayedApply
        {
            protected override void ToStringInternal()
            {
                String2 = Context.Apply(String, this);
            }

            public DelayedApply(string String, Context Context)
                : base(String, Context)
            {
            }

            public DelayedApply(string String)
                : this(String, MainContext)
            {
            }
        }

        /// <summary>
        /// Same as DelayedApply but resolves through ApplyControl, so the callback gets Control =
        /// true.
        /// </summary>
        public class DelayedApplyControl : BaseDelayedApply
        {
            protected override void ToStringInternal()
            {
                String2 = Context.ApplyControl(String, this);
            }

            public DelayedApplyControl(string String, Context Context)
                : base(String, Context)
            {
            }

            public DelayedApplyControl(string String)
                : this(String, MainContext)
            {
            }
        }

        /// <summary>
        /// Places What just left of OfWhat. Example: OfWhat.Left 200, What.Width 80, margins 3 and
        /// 3 give 200 - 80 - 6 = 114.
        /// </summary>
        public static void PutToTheLeftOf(Control What, Control OfWhat)
        {
            What.Left = OfWhat.Left - What.Width - GetPaddingBetweenX(What, OfWhat);
        }

        public static void PutToTheRightOf(Control What, Control OfWhat)
        {          
            What.Left = OfWhat.Left + OfWhat.Width + GetPaddingBetweenX(What, OfWhat);
        }

        /// <summary>
        /// Puts What right of From and sizes it to end before To's left edge, less the margin gap.
        /// </summary>
        public static void StretchBetween(Control What, Control From, Control To)
        {
            What.Left = From.Left + From.Width + GetPaddingBetweenX(What, From);
            What.Width = To.Left - What.Left - GetPaddingBetweenX(What, To);
        }

        /// <summary>
        /// Sums Control1's left margin and Control2's right margin, regardless of which control is
        /// actually on the left.
        /// </summary>
        public static int GetPaddingBetweenX(Control Control1, Control Control2)
        {
            return Control1.Margin.Left + Control2.Margin.Right;
        }

        public static int GetPaddingBetweenY(Control Control1, Control Control2)
        {
            return Control1.Margin.Top + Control2.Margin.Bottom;
        }

        /// <summary>
        /// Static field initialisers run before this body, so MainContext already exists; these
        /// phrases are cut out of control and menu text as separate substitutions.
        /// </summary>
        static LanguageLocalisation()
        {
            MainContext.AddAutoReplacement("Meldara' Simpsons Hit & Run Mod Launcher");
            MainContext.AddAutoReplacement("Mod Launcher");
            MainContext.AddAutoReplacement("Donut Team");
            MainContext.AddAutoReplacement("Windows Explorer");
        }

        /// <summary>
        /// Root of every context chain; the static wrappers below and the parameterless Context and
        /// DelayedApply constructors all use it.
        /// </summary>
        private static readonly Context MainContext = new Context(null);

        public static string Apply(string String)
        {
            return MainContext.Apply(String);
        }

        public static string ApplyFormat(string format, params object[] args)
        {
            return MainContext.ApplyFormat(format, args);
        }

        public static string ApplyControl(string String)
        {
            return MainContext.ApplyControl(String);
        }

        public static string ApplyFormatControl(string format, params object[] args)
        {
            return MainContext.ApplyFormatControl(format, args);
        }

        public static bool Apply(Control Control, ToolTip ToolTip)
        {
            return MainContext.Apply(Control, ToolTip);
        }

        public static void Apply(ToolStripItem ToolStripItem)
        {
            MainContext.Apply(ToolStripItem);
        }

        public static void Apply(ContextMenuStrip ContextMenuStrip)
        {
            MainContext.Apply(ContextMenuStrip);
        }
    }
}
