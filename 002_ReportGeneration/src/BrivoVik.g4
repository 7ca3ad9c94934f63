/*
 * Formula language of the report functions (013: ReportFunctionContainer,
 * ReportFunctionEvaluatorVisitor, GetAllVariableAliasesListener, GetChildParamsListener).
 * The evaluator compares operator tokens by their implicit names: '/' must stay T__5 and
 * '+' T__6, so the literals keep their order of first appearance below.
 */
grammar BrivoVik;

init
	: expr
	;

expr
	: ('(' expr ')' | '[' expr ']')							# parenthesis
	| expr op=('*'|'/') expr								# mulDiv
	| expr op=('+'|'-') expr								# addSub
	| number												# num
	| functionName=ID '(' paramList=functionParamList ')'	# functionCall
	;

functionParamList
	: (functionParamRule (',' functionParamRule)*)?
	;

functionParamRule
	: anExperssion=expr
	| anID=ID
	| aParamValue=PARAMVALUE
	;

number
	: digitSequence ('.' digitSequence)?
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
