' Stand-in for the commercial DevExpress WinForms editors, which no registry serves: only the
' types and members that CDD801A uses, built on plain Windows Forms controls.
Imports System.Windows.Forms.VisualStyles

Namespace DevExpress.Utils
    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

    Public Enum FormatType
        None
        Numeric
        DateTime
        [Custom]
    End Enum

    Public Class FormatInfo
        Public Property FormatString As String = ""
        Public Property FormatType As FormatType
    End Class
End Namespace

Namespace DevExpress.XtraEditors
    Public Class SimpleButton
        Inherits Button
    End Class

    Public Enum HighlightStyle
        [Default]
        Standard
        Skinned
    End Enum

    ''' <summary>
    ''' A check box whose view info reports the size of the check glyph it draws.
    ''' </summary>
    Public Class CheckEdit
        Inherits CheckBox

        ''' <summary>
        ''' The rectangle always starts at Point.Empty and has the theme's unchecked glyph size,
        ''' whatever the control's CheckAlign or padding; DevExpress reports the glyph where the
        ''' editor actually draws it.
        ''' </summary>
        Public Function GetViewInfo() As ViewInfo.CheckEditViewInfo
            Using g As Graphics = CreateGraphics()
                Dim glyph As Size = CheckBoxRenderer.GetGlyphSize(g, CheckBoxState.UncheckedNormal)
                Return New ViewInfo.CheckEditViewInfo(New Rectangle(Point.Empty, glyph))
            End Using
        End Function
    End Class
End Namespace

Namespace DevExpress.XtraEditors.ViewInfo
    Public Class CheckEditViewInfo
        Implements IDisposable

        Public ReadOnly Property CheckInfo As CheckEditGlyphInfo

        Public Sub New(ByVal glyphRect As Rectangle)
            CheckInfo = New CheckEditGlyphInfo With {.GlyphRect = glyphRect}
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CheckEditGlyphInfo
        Public Property GlyphRect As Rectangle
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Mask
    ''' <summary>
    ''' Only None and Numeric exist here; DevExpress's MaskType also has DateTime, RegEx and other
    ''' kinds.
    ''' </summary>
    Public Enum MaskType
        None
        Numeric
    End Enum

    Public Class MaskProperties
        Public Property EditMask As String = ""
        Public Property MaskType As MaskType
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Controls
    Public Class LookUpColumnInfo
        Public Property FieldName As String
        Public Property Caption As String
        Public Property Width As Integer
        Public Property Visible As Boolean = True

        Public Sub New(ByVal fieldName As String, ByVal caption As String, ByVal width As Integer)
            Me.FieldName = fieldName
            Me.Caption = caption
            Me.Width = width
        End Sub
    End Class

    Public Class LookUpColumnInfoCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, LookUpColumnInfo)

        Protected Overrides Function GetKeyForItem(ByVal item As LookUpColumnInfo) As String
            Return item.FieldName
        End Function
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
    ''' <summary>
    ''' The editor settings a grid column takes through its ColumnEdit.
    ''' </summary>
    Public Class RepositoryItem
        Implements ISupportInitialize

        Public Property Name As String
        Public Property AutoHeight As Boolean = True

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem

        Public ReadOnly Property Mask As New Mask.MaskProperties
        Public ReadOnly Property EditFormat As New Utils.FormatInfo
        Public Property MaxLength As Integer
    End Class

    ''' <summary>
    ''' Shows, for a value, the DisplayMember of the DataSource item whose ValueMember equals it.
    ''' </summary>
    Public Class RepositoryItemLookUpEdit
        Inherits RepositoryItem

        Public ReadOnly Property Columns As New Controls.LookUpColumnInfoCollection
        Public Property DataSource As Object
        Public Property ValueMember As String = ""
        Public Property DisplayMember As String = ""
        Public Property NullText As String = ""
        Public Property ShowHeader As Boolean = True
        Public Property ShowFooter As Boolean = True
        Public Property PopupFormMinSize As Size
        Public Property HighlightedItemStyle As HighlightStyle
    End Class
End Namespace
