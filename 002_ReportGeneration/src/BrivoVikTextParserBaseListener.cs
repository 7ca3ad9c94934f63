[System.CodeDom.Compiler.GeneratedCode("ANTLR", "4.12.0")]
[System.Diagnostics.DebuggerNonUserCode]
[System.CLSCompliant(false)]
public class BrivoVikTextParserBaseListener : IBrivoVikTextParserListener {
    public virtual void EnterInit([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.InitContext context) { }
    public virtual void ExitInit([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.InitContext context) { }
    public virtual void EnterMaster([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.MasterContext context) { }
    public virtual void ExitMaster([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.MasterContext context) { }
    public virtual void EnterContent([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.ContentContext context) { }
    public virtual void ExitContent([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.ContentContext context) { }
    public virtual void EnterMasterFunction([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.MasterFunctionContext context) { }
    public virtual void ExitMasterFunction([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.MasterFunctionContext context) { }
    public virtual void EnterFunction([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.FunctionContext context) { }
    public virtual void ExitFunction([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.FunctionContext context) { }
    public virtual void EnterFunctionParamRule([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.FunctionParamRuleContext context) { }
    public virtual void ExitFunctionParamRule([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.FunctionParamRuleContext context) { }
    public virtual void EnterCharData([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.CharDataContext context) { }
    public virtual void ExitCharData([Antlr4.Runtime.Misc.NotNull] BrivoVikTextParser.CharDataContext context) { }

    /// <inheritdoc/>
    /// <remarks>
    /// The default implementation does nothing.
    /// </remarks>
    public virtual void EnterEveryRule([Antlr4.Runtime.Misc.NotNull] Antlr4.Runtime.ParserRuleContext context) { }
    /// <inheritdoc/>
    /// <remarks>
    /// The default implementation does nothing.
    /// </remarks>
    public virtual void ExitEveryRule([Antlr4.Runtime.Misc.NotNull] Antlr4.Runtime.ParserRuleContext context) { }
    /// <inheritdoc/>
    /// <remarks>
    /// The default implementation does nothing.
    /// </remarks>
    public virtual void VisitTerminal([Antlr4.Runtime.Misc.NotNull] Antlr4.Runtime.Tree.ITerminalNode node) { }
    /// <inheritdoc/>
    /// <remarks>
    /// The default implementation does nothing.
    /// </remarks>
    public virtual void VisitErrorNode([Antlr4.Runtime.Misc.NotNull] Antlr4.Runtime.Tree.IErrorNode node) { }
}
