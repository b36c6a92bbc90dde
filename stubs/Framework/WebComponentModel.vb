' Stand-in for the maker's web property-grid framework (QUALERA.Web.UI.ComponentModel), which can't
' be had: the base of a web property editor, and a checkbox list control that renders one row per
' item and reads back the posted checkboxes.
Imports System.Collections.Specialized
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace QUALERA.Web.UI.ComponentModel

    Public Interface IEditorControl
        Property Text() As String
        Property HelpUrl() As String
    End Interface

    ''' <summary>
    ''' The host gives the editor the owning object and the property's value, calls BeginEdit,
    ''' shows EditorControl, and ends with EndEdit or CancelEdit.
    ''' </summary>
    Public MustInherit Class UITypeEditorBase

        Private _text As String
        Private _propertyOwner As Object
        Private _propertyValue As Object

        Public Overridable ReadOnly Property EditorControl() As Control
            Get
                Return Nothing
            End Get
        End Property

        Public Property Text() As String
            Get
                Return _text
            End Get
            Set(ByVal Value As String)
                _text = Value
            End Set
        End Property

        Public Property PropertyOwner() As Object
            Get
                Return _propertyOwner
            End Get
            Set(ByVal Value As Object)
                _propertyOwner = Value
            End Set
        End Property

        Public Property PropertyValue() As Object
            Get
                Return _propertyValue
            End Get
            Set(ByVal Value As Object)
                _propertyValue = Value
            End Set
        End Property

        Public MustOverride Sub BeginEdit()
        Public MustOverride Sub CancelEdit()
        Public MustOverride Sub EndEdit()

    End Class

    Public Structure SelectionEditorFormColumnDescriptor
        Public ColumnHeader As String
        Public PropertyName As String
        Public ImageUrlPropertyName As String
    End Structure

    ''' <summary>
    ''' A table with a checkbox per item, checked for the selected ones; each checkbox posts the
    ''' item's index.
    ''' </summary>
    Public Class SelectionEditorControl
        Inherits WebControl
        Implements IEditorControl, IPostBackDataHandler

        Private _text As String
        Private _helpUrl As String
        Private _allowSelectAll As Boolean = True
        Private _items As IList
        Private _selected As IList
        Private _columns As SelectionEditorFormColumnDescriptor()
        Private _posted As String()

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Table)
        End Sub

        Public Property Text() As String Implements IEditorControl.Text
            Get
                Return _text
            End Get
            Set(ByVal Value As String)
                _text = Value
            End Set
        End Property

        Public Property HelpUrl() As String Implements IEditorControl.HelpUrl
            Get
                Return _helpUrl
            End Get
            Set(ByVal Value As String)
                _helpUrl = Value
            End Set
        End Property

        Public Property AllowSelectAll() As Boolean
            Get
                Return _allowSelectAll
            End Get
            Set(ByVal Value As Boolean)
                _allowSelectAll = Value
            End Set
        End Property

        Private ReadOnly Property FieldName() As String
            Get
                Return If(UniqueID, "selection")
            End Get
        End Property

        Public Overloads Sub DataBind(ByVal items As IList, ByVal selected As IList, ByVal columns As SelectionEditorFormColumnDescriptor())
            _items = items
            _selected = selected
            _columns = columns
        End Sub

        Private Shared Function PropertyText(ByVal item As Object, ByVal name As String) As String
            If String.IsNullOrEmpty(name) Then Return Nothing
            Return Convert.ToString(System.ComponentModel.TypeDescriptor.GetProperties(item)(name).GetValue(item))
        End Function

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If Not String.IsNullOrEmpty(_text) Then
                writer.RenderBeginTag(HtmlTextWriterTag.Caption)
                writer.WriteEncodedText(_text)
                If Not String.IsNullOrEmpty(_helpUrl) Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, _helpUrl)
                    writer.RenderBeginTag(HtmlTextWriterTag.A)
                    writer.Write("?")
                    writer.RenderEndTag()
                End If
                writer.RenderEndTag()
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            writer.RenderBeginTag(HtmlTextWriterTag.Th)
            If _allowSelectAll Then
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "checkbox")
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "var c=document.getElementsByName('" & FieldName & "');for(var i=0;i<c.length;i++)c[i].checked=this.checked;")
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
            End If
            writer.RenderEndTag()
            For Each column As SelectionEditorFormColumnDescriptor In _columns
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                writer.WriteEncodedText(column.ColumnHeader)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            For index As Integer = 0 To _items.Count - 1
                Dim item As Object = _items(index)
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                writer.RenderBeginTag(HtmlTextWriterTag.Td)
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "checkbox")
                writer.AddAttribute(HtmlTextWriterAttribute.Name, FieldName)
                writer.AddAttribute(HtmlTextWriterAttribute.Value, index.ToString())
                If _selected.Contains(item) Then writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked")
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
                writer.RenderEndTag()
                For Each column As SelectionEditorFormColumnDescriptor In _columns
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    Dim imageUrl As String = PropertyText(item, column.ImageUrlPropertyName)
                    If Not String.IsNullOrEmpty(imageUrl) Then
                        writer.AddAttribute(HtmlTextWriterAttribute.Src, imageUrl)
                        writer.RenderBeginTag(HtmlTextWriterTag.Img)
                        writer.RenderEndTag()
                    End If
                    writer.WriteEncodedText(PropertyText(item, column.PropertyName))
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            Next
        End Sub

        ''' <summary>
        ''' Keeps the indexes of the checkboxes that were posted checked.
        ''' </summary>
        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            _posted = If(postCollection.GetValues(FieldName), New String() {})
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        ''' <summary>
        ''' After a post, the selected list holds the posted items, in the order of items.
        ''' </summary>
        Public Sub UpdateSelectedItems(ByVal items As IList, ByVal selected As IList)
            If _posted Is Nothing Then Return
            selected.Clear()
            For index As Integer = 0 To items.Count - 1
                If Array.IndexOf(_posted, index.ToString()) >= 0 Then selected.Add(items(index))
            Next
        End Sub

    End Class

End Namespace
