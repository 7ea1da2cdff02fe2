Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Partial Public Class mirafen
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    ''' <summary>
    ''' Inserts in model space a table of the rows read back from a report: a merged title row, a
    ''' header row, then one row per value (element, rank for the rank report, section, value), the
    ''' element cells merged while the element stays the same. The user picks the insertion point;
    ''' a cancelled pick inserts nothing. The style TABLE_PROFILECHECK_STYLE_NAME is used when the
    ''' drawing has it, otherwise "Standard". Returns True when the table was inserted.
    ''' </summary>
    Public Function creaTabella(titolo As String, nomeTracciato As String, tipoReport As String, dati As List(Of datiTabella)) As Boolean
        Dim inserita As Boolean = False
        GetCivilObject()
        Try
            Dim intestazione As New List(Of String) From {"Elemento", "Verifica", "Valore"}
            If tipoReport = "R" Then intestazione.Insert(1, "Rango")
            Dim nCols As Integer = intestazione.Count

            Dim resPoint As PromptPointResult = m_Editor.GetPoint(vbLf & "Seleziona punto di inserimento della tabella: ")
            If resPoint.Status <> PromptStatus.OK Then Return False

            Using tr As Transaction = m_Database.TransactionManager.StartTransaction()
                Dim dict As DBDictionary = tr.GetObject(m_Database.TableStyleDictionaryId, OpenMode.ForRead)
                Dim tb As New Table()
                tb.TableStyle = dict.GetAt(If(dict.Contains(TABLE_PROFILECHECK_STYLE_NAME), TABLE_PROFILECHECK_STYLE_NAME, "Standard"))
                ' Row 0 holds the title and row 1 the header, so dati(i) fills row i + 2.
                tb.SetSize(dati.Count + 2, nCols)
                tb.SetRowHeight(3)
                For j As Integer = 0 To nCols - 1
                    tb.Columns(j).Width = If(j = nCols - 1, 120, 40)
                Next
                tb.Position = resPoint.Value
                tb.MergeCells(CellRange.Create(tb, 0, 0, 0, nCols - 1))
                tb.Cells(0, 0).TextString = titolo & " - " & nomeTracciato
                tb.Cells(0, 0).Style = "_TITLE"
                tb.Cells(0, 0).Alignment = CellAlignment.MiddleCenter
                For j As Integer = 0 To nCols - 1
                    tb.Cells(1, j).TextString = intestazione(j)
                    tb.Cells(1, j).Style = "_HEADER"
                    tb.Cells(1, j).Alignment = CellAlignment.MiddleCenter
                Next

                Dim primaRiga As Integer = 2
                For i As Integer = 0 To dati.Count - 1
                    Dim valori As New List(Of String) From {dati(i).ent, dati(i).tipo, dati(i).val}
                    If tipoReport = "R" Then valori.Insert(1, dati(i).rango)
                    For j As Integer = 0 To nCols - 1
                        tb.Cells(i + 2, j).TextString = valori(j)
                        tb.Cells(i + 2, j).Style = "_DATA"
                        tb.Cells(i + 2, j).Alignment = CellAlignment.MiddleLeft
                    Next
                    ' The element cells of consecutive rows of one element are merged.
                    If i = dati.Count - 1 OrElse dati(i + 1).ent <> dati(i).ent Then
                        If i + 2 > primaRiga Then tb.MergeCells(CellRange.Create(tb, primaRiga, 0, i + 2, 0))
                        primaRiga = i + 3
                    End If
                Next
                tb.GenerateLayout()

                Dim bt As BlockTable = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead)
                Dim btr As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                btr.AppendEntity(tb)
                tr.AddNewlyCreatedDBObject(tb, True)
                tr.Commit()
                inserita = True
            End Using
        Catch ex As System.Exception
            m_Editor.WriteMessage("ERRORE: " & ex.Message & Convert.ToChar(10))
        End Try
        Return inserita
    End Function

End Class
