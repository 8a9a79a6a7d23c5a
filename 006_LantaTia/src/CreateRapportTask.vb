Imports System.Globalization
Imports System.IO
Imports OfficeOpenXml

''' <summary>
''' Writes a data table of fixes into an Excel report made from a template: the template's first
''' sheet receives a header row of the column names, then one row a fix, in the table's order.
''' </summary>
Friend Class CreateRapportTask

    Private ReadOnly _dataTable As DataTable
    Private ReadOnly _outputPath As String
    Private ReadOnly _templatePath As String

    Public Sub New(dataTable As DataTable, outputPath As String, templatePath As String)

        _dataTable = dataTable
        _outputPath = outputPath
        _templatePath = templatePath

    End Sub

    Public Sub Execute()

        File.Copy(_templatePath, _outputPath, True)
        Using package As New ExcelPackage(New FileInfo(_outputPath))
            Dim sheet = If(package.Workbook.Worksheets.FirstOrDefault, package.Workbook.Worksheets.Add("Rapport"))
            sheet.Cells(1, 1).LoadFromDataTable(_dataTable, True)
            package.Save()
        End Using

    End Sub

    ''' <summary>
    ''' Sets the new fonction on the rows of each group, in the table and in the report written by
    ''' Execute. A row belongs to a group when its time lies between the group's start and end and
    ''' its couche, machine and operateur, where the table has them, are the group's.
    ''' </summary>
    Public Shared Sub UpdateFonctionInGroups(groupsToUpdate As List(Of GroupEntry), newFonction As String, dataTable As DataTable, xlsFilePath As String)

        Using package As New ExcelPackage(New FileInfo(xlsFilePath))
            Dim sheet = package.Workbook.Worksheets.First
            ' Execute writes the header on row 1 and the table's columns in order from column 1.
            Dim fonctionColumn = dataTable.Columns(Constants.FONCTION_COLUMN_NAME).Ordinal + 1
            For Each group In groupsToUpdate
                For rowIndex = 0 To dataTable.Rows.Count - 1
                    Dim row = dataTable.Rows(rowIndex)
                    If IsInGroup(row, group) Then
                        row(Constants.FONCTION_COLUMN_NAME) = newFonction
                        sheet.Cells(rowIndex + 2, fonctionColumn).Value = newFonction
                    End If
                Next
                group.Fonction = newFonction
            Next
            package.Save()
        End Using

    End Sub

    Private Shared Function IsInGroup(row As DataRow, group As GroupEntry) As Boolean

        Dim table = row.Table
        For Each pair In {({Constants.COUCHE_COLUMN_NAME, group.Couche}), ({Constants.MACHINE_COLUMN_NAME, group.Machine}), ({Constants.OPERATEUR_COLUMN_NAME, group.Operateur})}
            If table.Columns(pair(0)) IsNot Nothing AndAlso Not String.Equals(row(pair(0)).ToString, pair(1)) Then
                Return False
            End If
        Next
        Dim value = row(Constants.TIME_COLUMN_NAME)
        Dim time As Date
        If TypeOf value Is Date Then
            time = value
        ElseIf Not Date.TryParse(value.ToString, CultureInfo.InvariantCulture, DateTimeStyles.None, time) Then
            Return False
        End If
        Return time >= group.StartTime AndAlso time <= group.EndTime

    End Function

End Class
