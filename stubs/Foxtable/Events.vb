' Stands in for the host program, which is not here: the arguments the host passes to the
' project's event procedures, and the host's enumerations under every name the parts use.
Imports System.Windows.Forms

Namespace Foxtable

    Public Class BeforeConnectOuterDataSourceEventArgs
        Inherits EventArgs
        Public Property ConnectionString As String
    End Class

    Public Class BeforeLoadOuterTableEventArgs
        Inherits EventArgs
        Public Property DataTableName As String
        Public Property SelectString As String
    End Class

    Public Class DataColEventArgs
        Inherits EventArgs
        Public Property DataTable As DataTable
        Public Property DataRow As DataRow
        Public Property DataCol As DataCol
        Public Property OldValue As Object
        Public Property NewValue As Object
        Public Property Cancel As Boolean
    End Class

    Public Class TableEventArgs
        Inherits EventArgs
        Public Property Table As Table
        Public Property Cancel As Boolean
    End Class

    Public Class RowColEventArgs
        Inherits TableEventArgs
        Public Property Row As Row
        Public Property Col As Col
    End Class

    Public Class KeyEventArgs
        Inherits TableEventArgs
        Public Property KeyCode As Keys
    End Class

    Public Class KeyEditEventArgs
        Inherits RowColEventArgs
        Public Property KeyCode As Keys
    End Class

    Public Class KeyPressEditEventArgs
        Inherits RowColEventArgs
        Public Property KeyChar As Char
    End Class

    Public Class DrawCellEventArgs
        Inherits RowColEventArgs
        ''' <summary>The name of the style the cell is drawn in, e.g. 负数.</summary>
        Public Property Style As String
    End Class

    Public Class FormEventArgs
        Inherits EventArgs
        Public Property Form As WinForm.Form
        Public Property Cancel As Boolean
    End Class

    Public Class ControlEventArgs
        Inherits FormEventArgs
        Public Property Sender As Object
    End Class

    Public Class TreeViewEventArgs
        Inherits ControlEventArgs
        Public Property Node As WinForm.TreeNode
    End Class

    Public Class TreeNodeEditEventArgs
        Inherits TreeViewEventArgs
        Public Property NewText As String
    End Class

    Public Class ItemCheckEventArgs
        Inherits ControlEventArgs
        Public Property Checked As Boolean
        Public Property Index As Integer
    End Class

    Public Class TopicLinkEventArgs
        Inherits ControlEventArgs
        Public Property Link As TopicLink
    End Class

    Public Class TopicLink
        Public Property Text As String
    End Class

    Public Enum SourceType
        Internal = 0
        Access = 1
        table = 1
        SqlServer = 2
        SqlClient = 2
        SQL = 2
    End Enum

    Public Enum DataTableSourceTypeEnum
        Internal = 0
        OleDb = 1
        SqlServer = 2
    End Enum

    Public Enum SourceTypeEnum
        Internal = 0
        Local = 1
        External = 2
    End Enum

    Public Enum AggregateEnum
        Sum
        Average
        Count
        Max
        Min
    End Enum

    Public Enum DateGroupEnum
        None
        Year
        Quarter
        Month
        Day
    End Enum

End Namespace
