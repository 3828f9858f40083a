' Stand-in for the UtilityLibrary controls (CommandBars toolbar, WinControls combo and text box),
' which can't be had here: each is the WinForms control that does the same work.
Namespace UtilityLibrary.CommandBars

    ''' <summary>A toolbar; Items(i) gives its items in the order they were added.</summary>
    Public Class ToolBarEx
        Inherits ToolStrip

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    Public Enum ToolBarItemStyle
        PushButton
    End Enum

    ''' <summary>A toolbar button; ToolTip is the text shown when the pointer rests on it.</summary>
    Public Class ToolBarItem
        Inherits ToolStripButton

        Public Property Style As ToolBarItemStyle

        Public Property ToolTip As String
            Get
                Return ToolTipText
            End Get
            Set(ByVal value As String)
                ToolTipText = value
            End Set
        End Property
    End Class

End Namespace

Namespace UtilityLibrary.WinControls

    Public Class TextComboBox
        Inherits ComboBox
    End Class

    Public Class TextBoxEx
        Inherits TextBox
    End Class

End Namespace
