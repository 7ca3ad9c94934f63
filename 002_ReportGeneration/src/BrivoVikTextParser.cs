[System.CodeDom.Compiler.GeneratedCode("ANTLR", "4.12.0")]
[System.CLSCompliant(false)]
public class BrivoVikTextParser : Antlr4.Runtime.Parser {
    protected static Antlr4.Runtime.Dfa.DFA[] decisionToDFA;
    protected static Antlr4.Runtime.Atn.PredictionContextCache sharedContextCache;
    public const int OPEN = 1;
    public const int TEXT = 2;
    public const int SEA_WS = 3;
    public const int CLOSE = 4;
    public const int OPENBRACKET = 5;
    public const int CLOSEBRACKET = 6;
    public const int ID = 7;
    public const int RULE_init = 0;
    public const int RULE_master = 1;
    public const int RULE_content = 2;
    public const int RULE_masterFunction = 3;
    public const int RULE_function = 4;
    public const int RULE_functionParamRule = 5;
    public const int RULE_charData = 6;
    public static readonly string[] ruleNames;
    private static readonly string[] _LiteralNames;
    private static readonly string[] _SymbolicNames;
    public static readonly Antlr4.Runtime.IVocabulary DefaultVocabulary;
    private static int[] _serializedATN;
    public static readonly Antlr4.Runtime.Atn.ATN _ATN;
    [Antlr4.Runtime.Misc.NotNullAttribute]
    public override Antlr4.Runtime.IVocabulary Vocabulary {
        get {
            return DefaultVocabulary;
        }
    }
    public override string GrammarFileName {
        get {
            return "BrivoVikTextParser.g4";
        }
    }
    public override string[] RuleNames {
        get {
            return ruleNames;
        }
    }
    public override int[] SerializedAtn {
        get {
            return _serializedATN;
        }
    }
    static BrivoVikTextParser() {
        sharedContextCache = new Antlr4.Runtime.Atn.PredictionContextCache();
        ruleNames = new string[]{"init", "master", "content", "masterFunction", "function", "functionParamRule", "charData"};
        _LiteralNames = new string[]{null, "'{'", null, null, "'}'", "'('", "')'"};
        _SymbolicNames = new string[]{null, "OPEN", "TEXT", "SEA_WS", "CLOSE", "OPENBRACKET", "CLOSEBRACKET", "ID"};
        DefaultVocabulary = new Antlr4.Runtime.Vocabulary(_LiteralNames, _SymbolicNames);
        _serializedATN = new int[]{4, 1, 7, 51, 2, 0, 7, 0, 2, 1, 7, 1, 2, 2, 7, 2, 2, 3, 7, 3, 2, 4, 7, 4, 2, 5, 7, 5, 2, 6, 7, 6, 1, 0, 4, 0, 16, 8, 0, 11, 0, 12, 0, 17, 1, 1, 5, 1, 21, 8, 1, 10, 1, 12, 1, 24, 9, 1, 1, 1, 5, 1, 27, 8, 1, 10, 1, 12, 1, 30, 9, 1, 1, 1, 1, 1, 1, 2, 1, 2, 1, 3, 1, 3, 1, 3, 1, 3, 1, 4, 1, 4, 1, 4, 1, 4, 1, 4, 1, 5, 1, 5, 3, 5, 47, 8, 5, 1, 6, 1, 6, 1, 6, 0, 0, 7, 0, 2, 4, 6, 8, 10, 12, 0, 1, 1, 0, 2, 3, 47, 0, 15, 1, 0, 0, 0, 2, 22, 1, 0, 0, 0, 4, 33, 1, 0, 0, 0, 6, 35, 1, 0, 0, 0, 8, 39, 1, 0, 0, 0, 10, 46, 1, 0, 0, 0, 12, 48, 1, 0, 0, 0, 14, 16, 3, 2, 1, 0, 15, 14, 1, 0, 0, 0, 16, 17, 1, 0, 0, 0, 17, 15, 1, 0, 0, 0, 17, 18, 1, 0, 0, 0, 18, 1, 1, 0, 0, 0, 19, 21, 3, 4, 2, 0, 20, 19, 1, 0, 0, 0, 21, 24, 1, 0, 0, 0, 22, 20, 1, 0, 0, 0, 22, 23, 1, 0, 0, 0, 23, 28, 1, 0, 0, 0, 24, 22, 1, 0, 0, 0, 25, 27, 3, 6, 3, 0, 26, 25, 1, 0, 0, 0, 27, 30, 1, 0, 0, 0, 28, 26, 1, 0, 0, 0, 28, 29, 1, 0, 0, 0, 29, 31, 1, 0, 0, 0, 30, 28, 1, 0, 0, 0, 31, 32, 3, 4, 2, 0, 32, 3, 1, 0, 0, 0, 33, 34, 3, 12, 6, 0, 34, 5, 1, 0, 0, 0, 35, 36, 5, 1, 0, 0, 36, 37, 3, 8, 4, 0, 37, 38, 5, 4, 0, 0, 38, 7, 1, 0, 0, 0, 39, 40, 5, 7, 0, 0, 40, 41, 5, 5, 0, 0, 41, 42, 3, 10, 5, 0, 42, 43, 5, 6, 0, 0, 43, 9, 1, 0, 0, 0, 44, 47, 5, 7, 0, 0, 45, 47, 3, 8, 4, 0, 46, 44, 1, 0, 0, 0, 46, 45, 1, 0, 0, 0, 47, 11, 1, 0, 0, 0, 48, 49, 7, 0, 0, 0, 49, 13, 1, 0, 0, 0, 4, 17, 22, 28, 46};
        _ATN = new Antlr4.Runtime.Atn.ATNDeserializer().Deserialize(_serializedATN);
        decisionToDFA = new Antlr4.Runtime.Dfa.DFA[_ATN.NumberOfDecisions];
        for (int i = 0; i < _ATN.NumberOfDecisions; i++) {
            decisionToDFA[i] = new Antlr4.Runtime.Dfa.DFA(_ATN.GetDecisionState(i), i);
        }
    }
    public BrivoVikTextParser(Antlr4.Runtime.ITokenStream input) : this(input, System.Console.Out, System.Console.Error) {
    }
    public BrivoVikTextParser(Antlr4.Runtime.ITokenStream input, System.IO.TextWriter output, System.IO.TextWriter errorOutput) : base(input, output, errorOutput) {
        this.Interpreter = new Antlr4.Runtime.Atn.ParserATNSimulator(this, _ATN, decisionToDFA, sharedContextCache);
    }
    [Antlr4.Runtime.RuleVersionAttribute(0)]
    public BrivoVikTextParser.InitContext init() {
        BrivoVikTextParser.InitContext _localctx = new BrivoVikTextParser.InitContext(Context, State);
        EnterRule(_localctx, 0, RULE_init);
        int _la;
        try {
            EnterOuterAlt(_localctx, 1);
            {
            State = 15;
            ErrorHandler.Sync(this);
            _la = TokenStream.LA(1);
            do {
                {
                {
                State = 14;
                master();
                }
                }
                State = 17;
                ErrorHandler.Sync(this);
                _la = TokenStream.LA(1);
            } while ((_la & ~0x3f) == 0 && ((1L << _la) & 14L) != 0);
            }
        }
        catch (Antlr4.Runtime.RecognitionException re) {
            _localctx.exception = re;
            ErrorHandler.ReportError(this, re);
            ErrorHandler.Recover(this, re);
        }
        finally {
            ExitRule();
        }
        return _localctx;
    }
    [Antlr4.Runtime.RuleVersionAttribute(0)]
    public BrivoVikTextParser.MasterContext master() {
        BrivoVikTextParser.MasterContext _localctx = new BrivoVikTextParser.MasterContext(Context, State);
        EnterRule(_localctx, 2, RULE_master);
        int _la;
        try {
            int _alt;
            EnterOuterAlt(_localctx, 1);
            {
            State = 22;
            ErrorHandler.Sync(this);
            _alt = Interpreter.AdaptivePredict(TokenStream, 1, Context);
            while (_alt != 2 && _alt != global::Antlr4.Runtime.Atn.ATN.INVALID_ALT_NUMBER) {
                if (_alt == 1) {
                    {
                    {
                    State = 19;
                    content();
                    }
                    } 
                }
                State = 24;
                ErrorHandler.Sync(this);
                _alt = Interpreter.AdaptivePredict(TokenStream, 1, Context);
            }
            State = 28;
            ErrorHandler.Sync(this);
            _la = TokenStream.LA(1);
            while (_la==OPEN) {
                {
                {
                State = 25;
                masterFunction();
                }
                }
                State = 30;
                ErrorHandler.Sync(this);
                _la = TokenStream.LA(1);
            }
            State = 31;
            content();
            }
        }
        catch (Antlr4.Runtime.RecognitionException re) {
            _localctx.exception = re;
            ErrorHandler.ReportError(this, re);
            ErrorHandler.Recover(this, re);
        }
        finally {
            ExitRule();
        }
        return _localctx;
    }
    [Antlr4.Runtime.RuleVersionAttribute(0)]
    public BrivoVikTextParser.ContentContext content() {
        BrivoVikTextParser.ContentContext _localctx = new BrivoVikTextParser.ContentContext(Context, State);
        EnterRule(_localctx, 4, RULE_content);
        try {
            EnterOuterAlt(_localctx, 1);
            {
            State = 33;
            charData();
            }
        }
        catch (Antlr4.Runtime.RecognitionException re) {
            _localctx.exception = re;
            ErrorHandler.ReportError(this, re);
            ErrorHandler.Recover(this, re);
        }
        finally {
            ExitRule();
        }
        return _localctx;
    }
    [Antlr4.Runtime.RuleVersionAttribute(0)]
    public BrivoVikTextParser.MasterFunctionContext masterFunction() {
        BrivoVikTextParser.MasterFunctionContext _localctx = new BrivoVikTextParser.MasterFunctionContext(Context, State);
        EnterRule(_localctx, 6, RULE_masterFunction);
        try {
            EnterOuterAlt(_localctx, 1);
            {
            State = 35;
            Match(OPEN);
            State = 36;
            function();
            State = 37;
            Match(CLOSE);
            }
        }
        catch (Antlr4.Runtime.RecognitionException re) {
            _localctx.exception = re;
            ErrorHandler.ReportError(this, re);
            ErrorHandler.Recover(this, re);
        }
        finally {
            ExitRule();
        }
        return _localctx;
    }
    [Antlr4.Runtime.RuleVersionAttribute(0)]
    public BrivoVikTextParser.FunctionContext function() {
        BrivoVikTextParser.FunctionContext _localctx = new BrivoVikTextParser.FunctionContext(Context, State);
        EnterRule(_localctx, 8, RULE_function);
        try {
            EnterOuterAlt(_localctx, 1);
            {
            State = 39;
            _localctx.functionName = Match(ID);
            State = 40;
            Match(OPENBRACKET);
            State = 41;
            functionParamRule();
            State = 42;
            Match(CLOSEBRACKET);
            }
        }
        catch (Antlr4.Runtime.RecognitionException re) {
            _localctx.exception = re;
            ErrorHandler.ReportError(this, re);
            ErrorHandler.Recover(this, re);
        }
        finally {
            ExitRule();
        }
        return _localctx;
    }
    [Antlr4.Runtime.RuleVersionAttribute(0)]
    public BrivoVikTextParser.FunctionParamRuleContext functionParamRule() {
        BrivoVikTextParser.FunctionParamRuleContext _localctx = new BrivoVikTextParser.FunctionParamRuleContext(Context, State);
        EnterRule(_localctx, 10, RULE_functionParamRule);
        try {
            State = 46;
            ErrorHandler.Sync(this);
            switch ( Interpreter.AdaptivePredict(TokenStream, 3, Context) ) {
            case 1:
                EnterOuterAlt(_localctx, 1);
                {
                State = 44;
                _localctx.anID = Match(ID);
                }
                break;
            case 2:
                EnterOuterAlt(_localctx, 2);
                {
                State = 45;
                _localctx.aFunction = function();
                }
                break;
            }
        }
        catch (Antlr4.Runtime.RecognitionException re) {
            _localctx.exception = re;
            ErrorHandler.ReportError(this, re);
            ErrorHandler.Recover(this, re);
        }
        finally {
            ExitRule();
        }
        return _localctx;
    }
    [Antlr4.Runtime.RuleVersionAttribute(0)]
    public BrivoVikTextParser.CharDataContext charData() {
        BrivoVikTextParser.CharDataContext _localctx = new BrivoVikTextParser.CharDataContext(Context, State);
        EnterRule(_localctx, 12, RULE_charData);
        int _la;
        try {
            EnterOuterAlt(_localctx, 1);
            {
            State = 48;
            _la = TokenStream.LA(1);
            if ( !(_la==TEXT || _la==SEA_WS) ) {
            ErrorHandler.RecoverInline(this);
            }
            else {
                ErrorHandler.ReportMatch(this);
                Consume();
            }
            }
        }
        catch (Antlr4.Runtime.RecognitionException re) {
            _localctx.exception = re;
            ErrorHandler.ReportError(this, re);
            ErrorHandler.Recover(this, re);
        }
        finally {
            ExitRule();
        }
        return _localctx;
    }
    public class InitContext : Antlr4.Runtime.ParserRuleContext {
        [System.Diagnostics.DebuggerNonUserCode]
        public MasterContext[] master() {
            return GetRuleContexts<MasterContext>();
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public MasterContext master(int i) {
            return GetRuleContext<MasterContext>(i);
        }
        public InitContext(Antlr4.Runtime.ParserRuleContext parent, int invokingState)
            : base(parent, invokingState)
        {
        }
        public override int RuleIndex { get { return RULE_init; } }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void EnterRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.EnterInit(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void ExitRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.ExitInit(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override TResult Accept<TResult>(Antlr4.Runtime.Tree.IParseTreeVisitor<TResult> visitor) {
            IBrivoVikTextParserVisitor<TResult> typedVisitor = visitor as IBrivoVikTextParserVisitor<TResult>;
            if (typedVisitor != null) return typedVisitor.VisitInit(this);
            else return visitor.VisitChildren(this);
        }
    }
    public class MasterContext : Antlr4.Runtime.ParserRuleContext {
        [System.Diagnostics.DebuggerNonUserCode]
        public ContentContext[] content() {
            return GetRuleContexts<ContentContext>();
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public ContentContext content(int i) {
            return GetRuleContext<ContentContext>(i);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public MasterFunctionContext[] masterFunction() {
            return GetRuleContexts<MasterFunctionContext>();
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public MasterFunctionContext masterFunction(int i) {
            return GetRuleContext<MasterFunctionContext>(i);
        }
        public MasterContext(Antlr4.Runtime.ParserRuleContext parent, int invokingState)
            : base(parent, invokingState)
        {
        }
        public override int RuleIndex { get { return RULE_master; } }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void EnterRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.EnterMaster(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void ExitRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.ExitMaster(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override TResult Accept<TResult>(Antlr4.Runtime.Tree.IParseTreeVisitor<TResult> visitor) {
            IBrivoVikTextParserVisitor<TResult> typedVisitor = visitor as IBrivoVikTextParserVisitor<TResult>;
            if (typedVisitor != null) return typedVisitor.VisitMaster(this);
            else return visitor.VisitChildren(this);
        }
    }
    public class ContentContext : Antlr4.Runtime.ParserRuleContext {
        [System.Diagnostics.DebuggerNonUserCode]
        public CharDataContext charData() {
            return GetRuleContext<CharDataContext>(0);
        }
        public ContentContext(Antlr4.Runtime.ParserRuleContext parent, int invokingState)
            : base(parent, invokingState)
        {
        }
        public override int RuleIndex { get { return RULE_content; } }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void EnterRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.EnterContent(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void ExitRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.ExitContent(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override TResult Accept<TResult>(Antlr4.Runtime.Tree.IParseTreeVisitor<TResult> visitor) {
            IBrivoVikTextParserVisitor<TResult> typedVisitor = visitor as IBrivoVikTextParserVisitor<TResult>;
            if (typedVisitor != null) return typedVisitor.VisitContent(this);
            else return visitor.VisitChildren(this);
        }
    }
    public class MasterFunctionContext : Antlr4.Runtime.ParserRuleContext {
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode OPEN() { return GetToken(BrivoVikTextParser.OPEN, 0); }
        [System.Diagnostics.DebuggerNonUserCode]
        public FunctionContext function() {
            return GetRuleContext<FunctionContext>(0);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode CLOSE() { return GetToken(BrivoVikTextParser.CLOSE, 0); }
        public MasterFunctionContext(Antlr4.Runtime.ParserRuleContext parent, int invokingState)
            : base(parent, invokingState)
        {
        }
        public override int RuleIndex { get { return RULE_masterFunction; } }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void EnterRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.EnterMasterFunction(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void ExitRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.ExitMasterFunction(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override TResult Accept<TResult>(Antlr4.Runtime.Tree.IParseTreeVisitor<TResult> visitor) {
            IBrivoVikTextParserVisitor<TResult> typedVisitor = visitor as IBrivoVikTextParserVisitor<TResult>;
            if (typedVisitor != null) return typedVisitor.VisitMasterFunction(this);
            else return visitor.VisitChildren(this);
        }
    }
    public class FunctionContext : Antlr4.Runtime.ParserRuleContext {
        public Antlr4.Runtime.IToken functionName;
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode OPENBRACKET() { return GetToken(BrivoVikTextParser.OPENBRACKET, 0); }
        [System.Diagnostics.DebuggerNonUserCode]
        public FunctionParamRuleContext functionParamRule() {
            return GetRuleContext<FunctionParamRuleContext>(0);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode CLOSEBRACKET() { return GetToken(BrivoVikTextParser.CLOSEBRACKET, 0); }
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode ID() { return GetToken(BrivoVikTextParser.ID, 0); }
        public FunctionContext(Antlr4.Runtime.ParserRuleContext parent, int invokingState)
            : base(parent, invokingState)
        {
        }
        public override int RuleIndex { get { return RULE_function; } }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void EnterRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.EnterFunction(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void ExitRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.ExitFunction(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override TResult Accept<TResult>(Antlr4.Runtime.Tree.IParseTreeVisitor<TResult> visitor) {
            IBrivoVikTextParserVisitor<TResult> typedVisitor = visitor as IBrivoVikTextParserVisitor<TResult>;
            if (typedVisitor != null) return typedVisitor.VisitFunction(this);
            else return visitor.VisitChildren(this);
        }
    }
    public class FunctionParamRuleContext : Antlr4.Runtime.ParserRuleContext {
        public Antlr4.Runtime.IToken anID;
        public FunctionContext aFunction;
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode ID() { return GetToken(BrivoVikTextParser.ID, 0); }
        [System.Diagnostics.DebuggerNonUserCode]
        public FunctionContext function() {
            return GetRuleContext<FunctionContext>(0);
        }
        public FunctionParamRuleContext(Antlr4.Runtime.ParserRuleContext parent, int invokingState)
            : base(parent, invokingState)
        {
        }
        public override int RuleIndex { get { return RULE_functionParamRule; } }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void EnterRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.EnterFunctionParamRule(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void ExitRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.ExitFunctionParamRule(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override TResult Accept<TResult>(Antlr4.Runtime.Tree.IParseTreeVisitor<TResult> visitor) {
            IBrivoVikTextParserVisitor<TResult> typedVisitor = visitor as IBrivoVikTextParserVisitor<TResult>;
            if (typedVisitor != null) return typedVisitor.VisitFunctionParamRule(this);
            else return visitor.VisitChildren(this);
        }
    }
    public class CharDataContext : Antlr4.Runtime.ParserRuleContext {
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode TEXT() { return GetToken(BrivoVikTextParser.TEXT, 0); }
        [System.Diagnostics.DebuggerNonUserCode]
        public Antlr4.Runtime.Tree.ITerminalNode SEA_WS() { return GetToken(BrivoVikTextParser.SEA_WS, 0); }
        public CharDataContext(Antlr4.Runtime.ParserRuleContext parent, int invokingState)
            : base(parent, invokingState)
        {
        }
        public override int RuleIndex { get { return RULE_charData; } }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void EnterRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.EnterCharData(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override void ExitRule(Antlr4.Runtime.Tree.IParseTreeListener listener) {
            IBrivoVikTextParserListener typedListener = listener as IBrivoVikTextParserListener;
            if (typedListener != null) typedListener.ExitCharData(this);
        }
        [System.Diagnostics.DebuggerNonUserCode]
        public override TResult Accept<TResult>(Antlr4.Runtime.Tree.IParseTreeVisitor<TResult> visitor) {
            IBrivoVikTextParserVisitor<TResult> typedVisitor = visitor as IBrivoVikTextParserVisitor<TResult>;
            if (typedVisitor != null) return typedVisitor.VisitCharData(this);
            else return visitor.VisitChildren(this);
        }
    }
}
