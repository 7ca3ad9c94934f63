Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.IO

Namespace My.Resources

    ''' <summary>
    ''' The images that the project tree names through My.Resources. The images themselves are blank
    ''' 16x16 placeholders kept in Resources\ and embedded in the assembly under their file names.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Friend ReadOnly Property Folder_Close_16() As Bitmap
            Get
                Return GetEmbeddedBitmap("Folder_Close_16.png")
            End Get
        End Property

        Friend ReadOnly Property Folder_Open_16() As Bitmap
            Get
                Return GetEmbeddedBitmap("Folder_Open_16.png")
            End Get
        End Property

        ''' <summary>
        ''' A new Bitmap each call, copied off the resource stream so the stream can be closed.
        ''' </summary>
        Private Function GetEmbeddedBitmap(aResourceName As String) As Bitmap
            Using lStream As Stream = GetType(Resources).Assembly.GetManifestResourceStream(aResourceName)
                Using lImage As Image = Image.FromStream(lStream)
                    Return New Bitmap(lImage)
                End Using
            End Using
        End Function

    End Module

End Namespace
