/*
 * Kinds of scoreboard column: label, textbox or input comment box.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public enum eColumnType { Label, Textbox, InputCommentBox }
