' Stands in for the maker's libraries MyExtensionsTools, MyDateTools and MyTools: only the
' members that the controls call. A "Cht" date is the ROC date (year less 1911) as yyy/MM/dd.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace MyExtensionsTools

    Public Module ExtenString
        ''' <summary>Blank gives 0.</summary>
        <Extension()>
        Public Function ToMyDouble(parText As String) As Double
            If (parText & "").Trim() = "" Then Return 0
            Return CDbl(parText)
        End Function

        <Extension()>
        Public Function ToMyInteger(parText As String) As Integer
            Return CInt(parText.ToMyDouble())
        End Function

        ''' <summary>The number with thousands separators.</summary>
        <Extension()>
        Public Function ToMyNumberFormat(parText As String) As String
            Return parText.ToMyDouble().ToString("#,##0.##")
        End Function

        ''' <summary>The number without its thousands separators.</summary>
        <Extension()>
        Public Function ToMyNumberNonFormat(parText As String) As String
            Return (parText & "").Replace(",", "")
        End Function
    End Module

End Namespace

Namespace MyTools

    Public Class DateTool
        Public Enum DateSplitSymbol
            Slash
        End Enum

        Public Enum DateFormatType
            ChtDate
        End Enum

        ''' <summary>The last day of a month, as a Cht date; the year is an ROC year unless parADYear.</summary>
        Public Shared Function GetMonthFinishDate(parYear As Integer, parMonth As Integer, parSplit As DateSplitSymbol,
                                                  parFormat As DateFormatType, parADYear As Boolean) As String
            Dim datFirst As New Date(If(parADYear, parYear, parYear + 1911), parMonth, 1)
            Return ToChtDate(datFirst.AddMonths(1).AddDays(-1))
        End Function

        Friend Shared Function ToChtDate(parDate As Date) As String
            Return (parDate.Year - 1911).ToString("000") & parDate.ToString("/MM/dd", CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace

Namespace MyDateTools

    Public Class DateTool
        ''' <summary>Today as a Cht date.</summary>
        Public Shared Function GetChtSysDate() As String
            Return MyTools.DateTool.ToChtDate(Today)
        End Function
    End Class

End Namespace
