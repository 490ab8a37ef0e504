Imports System.IO

Namespace Global.pRoMiSeLanguage

    Public Module pRoMiSeLanguage

        Public Enum PageID As Integer
            ReportPage = 6
            CashInOutReport = 100
        End Enum

        Public Enum TextType As Integer
            PageText = 2
        End Enum

        ''' <summary>
        ''' Reads the texts of one page and text type from the language file: a Language element
        ''' holding Text elements whose attributes are PageID, TextType, TextID and one lang&lt;N&gt;
        ''' a language. The table has a TextID column and the lang columns, rows in TextID order.
        ''' A textID other than -1 keeps that text alone. A missing file or page gives an empty table.
        ''' </summary>
        Public Function LangInfo(ByVal pageID As Integer, ByVal textType As Integer, Optional ByVal textID As Integer = -1, Optional ByVal langFilePath As String = "") As DataTable
            Dim result As New DataTable
            result.Columns.Add("TextID", GetType(Integer))
            If langFilePath = "" OrElse Not File.Exists(langFilePath) Then Return result

            Dim ds As New DataSet
            ds.ReadXml(langFilePath)
            If Not ds.Tables.Contains("Text") Then Return result
            Dim texts As DataTable = ds.Tables("Text")

            For Each col As DataColumn In texts.Columns
                If col.ColumnName.StartsWith("lang") Then result.Columns.Add(col.ColumnName, GetType(String))
            Next
            For Each row As DataRow In texts.Rows
                If CInt(row("PageID")) <> pageID OrElse CInt(row("TextType")) <> textType Then Continue For
                If textID <> -1 AndAlso CInt(row("TextID")) <> textID Then Continue For
                Dim newRow As DataRow = result.NewRow
                For Each col As DataColumn In result.Columns
                    newRow(col.ColumnName) = row(col.ColumnName)
                Next
                result.Rows.Add(newRow)
            Next

            Dim view As New DataView(result, "", "TextID", DataViewRowState.CurrentRows)
            Return view.ToTable
        End Function

    End Module

    ''' <summary>
    ''' The LangID of each language, the N of the lang&lt;N&gt; columns.
    ''' </summary>
    Public Enum LanguageType As Integer
        ENGLISH = 1
        THAI = 2
    End Enum

    Public Class LanguageClass
        Public Class ProgramTypeClass
            ''' <summary>
            ''' The ProgramTypeID of each program module in ProgramProperty.
            ''' </summary>
            Public Enum CProgramModuleID As Integer
                Inventory = 2
            End Enum
        End Class
    End Class

End Namespace
