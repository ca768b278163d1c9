' Stands in for the maker's libraries MyCoreTools, MySessionTools and MyAutoUpdateDBData:
' only the members that the controls call.
Imports System.Collections.Generic

Namespace MyCoreTools

    ''' <summary>The host page's parameters by key; a key it lacks gives "".</summary>
    Public Class ParamsBox
        Private ReadOnly objItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(parKey As String) As Object
            Get
                If objItems.ContainsKey(parKey) Then Return objItems(parKey)
                Return ""
            End Get
            Set(value As Object)
                objItems(parKey) = value
            End Set
        End Property

        ''' <summary>The page mode; "2" is review.</summary>
        Public Function Get_Mode() As String
            Return CStr(Item("mode"))
        End Function
    End Class

    Public Class EnumFun
        Public Enum PageAction
            None
            Normal
            Add
            Edit
            Cancel
        End Enum
    End Class

End Namespace

Namespace MySessionTools

    ''' <summary>A plain stand-in for the signed-in session's defaults: this year (ROC, year less 1911)
    ''' and this month.</summary>
    Public Class SessionManager
        Public Shared ReadOnly Property Default_Year As Integer
            Get
                Return Today.Year - 1911
            End Get
        End Property

        Public Shared ReadOnly Property Default_Month As Integer
            Get
                Return Today.Month
            End Get
        End Property
    End Class

End Namespace

Namespace MyAutoUpdateDBData

    Public Class EnumClass
        ''' <summary>Add and Insert both insert.</summary>
        Public Enum SqlDMLType
            Add
            Insert
            Update
            Delete
        End Enum
    End Class

End Namespace
