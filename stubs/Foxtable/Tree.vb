' Stands in for the host program, which is not here: the tree control of the project's forms
' (Foxtable.WinForm.TreeView/TreeNode) over the real WinForms TreeView.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    ''' <summary>
    ''' Wraps a WinForms TreeView so form code can build, walk, select and edit nodes, and so tests
    ''' can click and edit nodes as a user would. Each TreeNode and TreeNodeCollection is a new
    ''' wrapper around the WinForms node or collection, so two wrappers are equal when they hold the
    ''' same node, not when they are the same object. CreateTree clears the tree. Then, for each row
    ''' the filter keeps, it splits the column's text on the separator and walks down the tree,
    ''' reusing a child with matching text and adding one where none matches. Events reach the form
    ''' through Form.Raise with a dictionary of arguments. A label edit is cancelled in the control
    ''' and passed on as AfterEditNode, so the new text shows only if the handler sets it.
    ''' </summary>
    Public Class TreeView
        Inherits Control

        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.TreeView With {.Width = 260, .Height = 380, .LabelEdit = True, .HideSelection = False, .PathSeparator = "\"}, x)
        End Sub

        Friend ReadOnly Property Tree As SWF.TreeView
            Get
                Return CType(BaseControl, SWF.TreeView)
            End Get
        End Property

        ''' <summary>Builds the tree from a column's "\"-separated paths.</summary>
        Public Sub CreateTree(table As String, col As String, separator As String, Optional filter As String = "", Optional sort As String = "")
            Tree.Nodes.Clear()
            Dim dt = GlobalProperties.DataTables(table)
            For Each r In dt.Select(filter, If(sort = "", col, sort))
                Dim nodes = Tree.Nodes
                For Each part In CStr(r(col) & "").Split({separator}, StringSplitOptions.RemoveEmptyEntries)
                    Dim n = nodes.Cast(Of SWF.TreeNode)().FirstOrDefault(Function(x) x.Text = part)
                    If n Is Nothing Then n = nodes.Add(part, part)
                    nodes = n.Nodes
                Next
            Next
        End Sub

        Public ReadOnly Property Nodes As TreeNodeCollection
            Get
                Return New TreeNodeCollection(Tree.Nodes)
            End Get
        End Property

        ''' <summary>Every node of the tree, parents before their children.</summary>
        Public ReadOnly Property AllNodes As List(Of TreeNode)
            Get
                Dim list As New List(Of TreeNode)
                Dim walk As Action(Of SWF.TreeNodeCollection) = Nothing
                walk = Sub(ns)
                           For Each n As SWF.TreeNode In ns
                               list.Add(New TreeNode(n))
                               walk(n.Nodes)
                           Next
                       End Sub
                walk(Tree.Nodes)
                Return list
            End Get
        End Property

        Public Property SelectedNode As TreeNode
            Get
                Return If(Tree.SelectedNode Is Nothing, Nothing, New TreeNode(Tree.SelectedNode))
            End Get
            Set(value As TreeNode)
                Tree.SelectedNode = value?.Base
            End Set
        End Property

        ''' <summary>Starts editing the selected node's text.</summary>
        Public Sub BeginEdit()
            If Tree.SelectedNode IsNot Nothing Then Tree.SelectedNode.BeginEdit()
        End Sub

        Public Sub CollapseAll()
            Tree.CollapseAll()
        End Sub

        Public Sub ExpandAll()
            Tree.ExpandAll()
        End Sub

        ''' <summary>Ends a node edit with a new text, as the user does (raising AfterEditNode).</summary>
        Public Sub EditNode(node As TreeNode, text As String)
            Form.Raise(Def.@AfterEditNode, Me, New Dictionary(Of String, Object) From {{"Node", node}, {"NewText", text}})
        End Sub

        ''' <summary>A click on a node, as the user's mouse does (it selects the node first).</summary>
        Public Sub ClickNode(node As TreeNode)
            Tree.SelectedNode = node.Base
            Form.Raise(Def.@NodeMouseClick, Me, NodeArgs(node.Base))
        End Sub

        ''' <summary>A double-click on a node (it selects the node first).</summary>
        Public Sub DoubleClickNode(node As TreeNode)
            Tree.SelectedNode = node.Base
            Form.Raise(Def.@NodeMouseDoubleClick, Me, NodeArgs(node.Base))
        End Sub

        Private Function NodeArgs(n As SWF.TreeNode) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"Node", New TreeNode(n)}}
        End Function

        Friend Overrides Sub BindEvent(name As String, handler As String)
            Dim me1 = Me
            Select Case name
                Case "AfterSelectNode" : AddHandler Tree.AfterSelect, Sub(s, a) me1.Form.Raise(handler, me1, me1.NodeArgs(a.Node))
                Case "NodeMouseClick" : AddHandler Tree.NodeMouseClick, Sub(s, a) me1.Form.Raise(handler, me1, me1.NodeArgs(a.Node))
                Case "NodeMouseDoubleClick" : AddHandler Tree.NodeMouseDoubleClick, Sub(s, a) me1.Form.Raise(handler, me1, me1.NodeArgs(a.Node))
                Case "AfterEditNode"
                    AddHandler Tree.AfterLabelEdit, Sub(s, a)
                                                        If a.Label Is Nothing Then Return
                                                        a.CancelEdit = True
                                                        me1.EditNode(New TreeNode(a.Node), a.Label)
                                                    End Sub
                Case Else : MyBase.BindEvent(name, handler)
            End Select
        End Sub
    End Class

    Public Class TreeNode
        Friend ReadOnly Base As SWF.TreeNode

        Friend Sub New(n As SWF.TreeNode)
            Base = n
        End Sub

        Public Property Name As String
            Get
                Return Base.Name
            End Get
            Set(value As String)
                Base.Name = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        ''' <summary>The texts from the root down to this node, joined by "\".</summary>
        Public ReadOnly Property FullPath As String
            Get
                Dim parts As New List(Of String)
                Dim n = Base
                While n IsNot Nothing
                    parts.Insert(0, n.Text)
                    n = n.Parent
                End While
                Return String.Join("\", parts)
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Return Base.Level
            End Get
        End Property

        Public ReadOnly Property Nodes As TreeNodeCollection
            Get
                Return New TreeNodeCollection(Base.Nodes)
            End Get
        End Property

        Public Sub Expand()
            Base.Expand()
        End Sub

        Public Sub CollapseAll()
            Base.Collapse(False)
        End Sub

        Public Sub Delete()
            Base.Remove()
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is TreeNode AndAlso CType(obj, TreeNode).Base Is Base
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Base.GetHashCode()
        End Function
    End Class

    Public Class TreeNodeCollection
        Implements IEnumerable(Of TreeNode)
        Private ReadOnly list As SWF.TreeNodeCollection

        Friend Sub New(l As SWF.TreeNodeCollection)
            list = l
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As TreeNode
            Get
                Return New TreeNode(list(index))
            End Get
        End Property

        Public Function Add(text As String) As TreeNode
            Return New TreeNode(list.Add(text, text))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
            Return list.Cast(Of SWF.TreeNode)().Select(Function(n) New TreeNode(n)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
