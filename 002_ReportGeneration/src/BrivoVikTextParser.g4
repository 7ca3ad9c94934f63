/*
 * Text-template language: runs of text with {function(param)} calls between them.
 */
parser grammar BrivoVikTextParser;

options { tokenVocab = BrivoVikTextLexer; }

init
	: master+
	;

master
	: content* masterFunction* content
	;

content
	: charData
	;

masterFunction
	: OPEN function CLOSE
	;

function
	: functionName=ID OPENBRACKET functionParamRule CLOSEBRACKET
	;

functionParamRule
	: anID=ID
	| aFunction=function
	;

charData
	: TEXT
	| SEA_WS
	;
