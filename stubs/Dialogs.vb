' Stand-in for the Windows API Code Pack dialogs (Microsoft.WindowsAPICodePack.Dialogs), which
' call Windows shell COM and comctl32: WinForms' MessageBox and file dialogs do the work here.
Imports System.Collections.ObjectModel

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum TaskDialogStandardIcon
        None
        Information
        [Error]
    End Enum

    Public Class TaskDialog
        Implements IDisposable
        Public Icon As TaskDialogStandardIcon
        Public Caption As String = ""
        Public Text As String = ""
        Public OwnerWindowHandle As IntPtr

        ''' <summary>
        ''' Unlike the Code Pack's TaskDialog, whose Show returns a TaskDialogResult, this stub's
        ''' Show returns nothing.
        ''' </summary>
        Public Sub Show()
            Dim boxIcon As MessageBoxIcon = MessageBoxIcon.None
            If Icon = TaskDialogStandardIcon.Information Then boxIcon = MessageBoxIcon.Information
            If Icon = TaskDialogStandardIcon.Error Then boxIcon = MessageBoxIcon.Error
            MessageBox.Show(Control.FromHandle(OwnerWindowHandle), Text, Caption, MessageBoxButtons.OK, boxIcon)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum CommonFileDialogResult
        None
        Ok
        Cancel
    End Enum

    Public Class CommonFileDialogFilter
        Public ReadOnly DisplayName As String
        Public ReadOnly ExtensionList As String

        Public Sub New(ByVal displayName As String, ByVal extensionList As String)
            Me.DisplayName = displayName
            Me.ExtensionList = extensionList
        End Sub
    End Class

    Public MustInherit Class CommonFileDialog
        Implements IDisposable
        Protected ReadOnly dialog As FileDialog
        Public ReadOnly Filters As New Collection(Of CommonFileDialogFilter)

        Protected Sub New(ByVal dialog As FileDialog, ByVal name As String)
            Me.dialog = dialog
            dialog.Title = name
        End Sub

        Public Property Title As String
            Get
                Return dialog.Title
            End Get
            Set(value As String)
                dialog.Title = value
            End Set
        End Property

        Public Property DefaultFileName As String
            Get
                Return dialog.FileName
            End Get
            Set(value As String)
                dialog.FileName = value
            End Set
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return dialog.FileName
            End Get
        End Property

        Public Function ShowDialog(Optional ByVal ownerWindowHandle As IntPtr = Nothing) As CommonFileDialogResult
            ' Each ExtensionList goes into the WinForms filter as given, so it must already be a
            ' pattern such as *.txt;*.log. The Code Pack also accepts bare extensions separated by
            ' commas and adds the *. itself.
            dialog.Filter = String.Join("|", Filters.Select(Function(f) f.DisplayName & "|" & f.ExtensionList))
            If dialog.ShowDialog(Control.FromHandle(ownerWindowHandle)) = DialogResult.OK Then Return CommonFileDialogResult.Ok
            Return CommonFileDialogResult.Cancel
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            dialog.Dispose()
        End Sub
    End Class

    Public Class CommonSaveFileDialog
        Inherits CommonFileDialog

        Public Sub New(ByVal name As String)
            MyBase.New(New SaveFileDialog, name)
        End Sub
    End Class

    Public Class CommonOpenFileDialog
        Inherits CommonFileDialog

        Public Sub New(ByVal name As String)
            MyBase.New(New OpenFileDialog, name)
        End Sub
    End Class

End Namespace
