/*
 * Formula language of the report functions (013: ReportFunctionContainer,
 * ReportFunctionEvaluatorVisitor, GetAllVariableAliasesListener, GetChildParamsListener).
 * The evaluator compares operator tokens by their implicit names: '/' must stay T__5 and
 * '+' T__6. Implicit tokens are numbered in order of first appearance, so the rules that hold
 * ',' and '.' come before expr: ',' '.' '(' ')' '*' '/' '+' '-'.
 * Braces are skipped: CarProfileString({CarReportName(mainCars)}) takes the call inside them
 * as its parameter, whose text the text-template parser reads. A syntax error (also a character
 * of no token) stops the parse with an exception, which the caller reports.
 */
grammar BrivoVik;

init
@init { ErrorHandler = new BailErrorStrategy(); }
	: expr
	;

functionParamList
	: (functionParamRule (',' functionParamRule)*)?
	;

number
	: digitSequence ('.' digitSequence)?
	;

expr
	: '(' expr ')'											# parenthesis
	| expr op=('*'|'/') expr								# mulDiv
	| expr op=('+'|'-') expr								# addSub
	| number												# num
	| functionName=ID '(' paramList=functionParamList ')'	# functionCall
	;

functionParamRule
	: anExperssion=expr
	| anID=ID
	| aParamValue=PARAMVALUE
	;

digitSequence
	: DIGIT+
	;

compileUnit
	: EOF
	;

ID			: [a-zA-Z_] [a-zA-Z_0-9]* ;
DIGIT		: [0-9] ;
PARAMVALUE	: '\'' ~['\r\n]* '\'' ;
WS			: [ \t\r\n]+ -> skip ;
BRACES		: [{}] -> skip ;
ERRORCHAR	: . ;
