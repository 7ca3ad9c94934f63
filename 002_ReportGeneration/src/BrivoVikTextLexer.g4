/*
 * Lexer of the text-template language read by BrivoVikTextParser: plain text outside braces,
 * function calls such as {CarLineColour(mainCars)} inside them.
 */
lexer grammar BrivoVikTextLexer;

OPEN		: '{' -> pushMode(INSIDE) ;
TEXT		: ~[{ \t\r\n]+ ;
SEA_WS		: [ \t\r\n]+ ;

mode INSIDE;

CLOSE		: '}' -> popMode ;
OPENBRACKET	: '(' ;
CLOSEBRACKET: ')' ;
ID			: [a-zA-Z_0-9]+ ;
