' Base user control that declares the members of a selection control built on a selectable ListBox
' and a selected ListBox. Every overridable member is empty, so a subclass that does not override
' one gets the type's default back: 0 for the counts, Nothing for the list boxes, collections,
' lists and strings, and no effect from the subs. Apart from Render, which only defers to the
' base, the members with behaviour are DisableControl and ClearControls, which store their flags
' in the public fields below.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports RendaVik.MachPanel.DBCore
Imports RendaVik.MachPanel.Utility

Public Class SelectableUserControl
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Public, so code can set the flag directly or through DisableControl; both read and write the
    ''' same value.
    ''' </summary>
    Public ControlDisabled As Boolean = False
    Public ControlClear As Boolean = False

    Overridable Property DisableControl() As Boolean
        Get
            Return ControlDisabled
        End Get
        Set(ByVal value As Boolean)
            ControlDisabled = value
        End Set
    End Property
    Overridable Property ClearControls() As Boolean
        Get
            Return ControlClear
        End Get
        Set(ByVal value As Boolean)
            ControlClear = value
        End Set
    End Property

    'Read Only Properties
    Overridable ReadOnly Property SelectedCount() As Integer
        Get
        End Get
    End Property
    Overridable ReadOnly Property SelectedLBX() As ListBox
        Get
        End Get
    End Property
    Overridable ReadOnly Property SelectableLBX() As ListBox
        Get
        End Get
    End Property
    Overridable ReadOnly Property SelectableCount() As Integer
        Get
        End Get
    End Property

    ''' <summary>
    ''' Empty here; SkipValue, MatchExact and DoPostBack have meaning only in an override.
    ''' </summary>
    Overridable Sub FillSelectable(ByVal Items As List(Of ListItem), ByVal SkipValue As String, ByVal MatchExact As Boolean, Optional ByVal DoPostBack As Boolean = False)
    End Sub

    Overridable Sub FillSelectableCustom(ByVal Items As List(Of ListItem))
    End Sub

    Overridable Sub InsertItemsInSelectable(ByVal Items As List(Of ListItem))
    End Sub

    Overridable Sub InsertItemsInSelected(ByVal Items As List(Of ListItem))
    End Sub
    Overridable Sub SetSelectedItemsByValue(ByVal SelectedValues As List(Of String), ByVal MatchExact As Boolean)
    End Sub
    Overridable Sub SetSelectedItemsByText(ByVal SelectedTexts As List(Of String), ByVal MatchExact As Boolean)
    End Sub
    Overridable Sub SelectAllItems()
    End Sub
    Overridable Sub DeSelectAllItems()
    End Sub
    ''' <summary>
    ''' Returns Nothing unless overridden, so callers through the base type must handle a missing
    ''' collection.
    ''' </summary>
    Overridable Function GetSelectableListItems() As ListItemCollection
    End Function

    Overridable Function GetSelectedListItems() As ListItemCollection
    End Function

    ''' <summary>
    ''' Adds nothing to the base rendering.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.Render(writer)
    End Sub
    Overridable Function GetSelectedListItemValues() As List(Of String)
    End Function
    Overridable Function GetSelectableListItemValues() As List(Of String)
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty string, unless overridden.
    ''' </summary>
    Overridable Function GetSelectedListItemValuesCommaSeparated() As String
    End Function
    Overridable Function GetSelectedListItemTextCommaSeparated() As String
    End Function
    Overridable Sub RemoveItemsInSelectable(ByVal Items As List(Of ListItem))
    End Sub
    Overridable Sub RemoveItemsInSelected(ByVal Items As List(Of ListItem))
    End Sub
    Overridable Sub DisableSelectionButtons()
    End Sub
    Overridable Sub EnableSelectionButtons()
    End Sub
End Class
