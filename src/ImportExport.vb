' Moves parody templates, held as XML documents, to and from a table named Templates in an Access
' database file opened through the ACE OLE DB provider. Export overwrites the target file with the
' embedded template database, creates the table, and inserts one row per document. Import reads
' every row back into a new document. Captions are flattened into a single text column on the way
' out. On the way in they are parsed and passed through UnifyCaptions, because end times are never
' stored and must be derived again from the caption text.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Module ImportExport

    Public Class Importer
        Public Shared Sub Export(Templates As List(Of XDocument), Filename As String)

            'Копируем шаблон
            File.WriteAllBytes(Filename, My.Resources.Template)

            'Подключаемся
            Dim csb As New OleDb.OleDbConnectionStringBuilder
            csb.DataSource = Filename
            csb.Provider = "Microsoft.ACE.OLEDB.16.0"

            Dim conn = New OleDbConnection(csb.ConnectionString)
            conn.Open()
            ' The Finally closes the connection even if a statement fails, but rows inserted
            ' before the failure stay in the file.
            Try
                'Создаем таблицу
                Dim TempCommand As New OleDbCommand("create table [Templates]([Input] VARCHAR(255), [Output] VARCHAR(255), [Captions] TEXT, [Credits1] TEXT, [Credits1 Title] TEXT, [Credits2] TEXT, [Credits2 Title] TEXT, [Credits3] TEXT, [Credits3 Title] TEXT, [Title] TEXT, [Name] TEXT, [Keywords] TEXT);", conn)

                TempCommand.ExecuteNonQuery()

                'Делаем команду на вставку
                Dim comm As New OleDbCommand("insert into [templates]([input],[output],[captions],[credits1],[credits1 title],[credits2],[credits2 title],[credits3],[credits3 title],[Title],[Name],[Keywords]) values(?,?,?,?,?,?,?,?,?,?,?,?);", conn)

                ' OleDb binds "?" placeholders by position, so parameter index n must match the
                ' nth column in the insert list, and all 12 are reused for every row.
                comm.Parameters.AddRange(Enumerable.Range(0, 12).Select(Function(x) New OleDbParameter).ToArray)
                For Each t In Templates
                    comm.Parameters(0).Value = t.Element("parody").Attribute("source").Value
                    ' With no output attribute, the output falls back to the source plus ".mp4",
                    ' e.g. "clip" gives "clip.mp4".
                    comm.Parameters(1).Value = If(t.Element("parody").Attribute("output") IsNot Nothing, t.Element("parody").Attribute("output").Value, comm.Parameters(0).Value + ".mp4")
                    ' Captions with starts 0 and 2.5 and texts Hi and Bye are stored as "0:Hi",
                    ' newline, "|", newline, "2.5:Bye". The caption end attribute is dropped, and
                    ' no captions at all gives NULL.
                    comm.Parameters(2).Value = If(t.Element("parody").Elements("caption").Count > 0, t.Element("parody").Elements("caption").Select(Function(s) $"{s.Attribute("start").Value}:{s.Value}").Aggregate(Function(x, y) x + vbNewLine + "|" + vbNewLine + y), DBNull.Value)
                    ' Only the first three credit elements fit the three credit column pairs; any
                    ' further ones are not written.
                    Dim cr = t.Element("parody").Elements("credit").ToArray
                    If cr.Count > 0 Then
                        ' An empty credit text or title is stored as NULL rather than as an empty
                        ' string.
                        comm.Parameters(3).Value = If(cr(0).Value <> "", cr(0).Value, DBNull.Value)
                        comm.Parameters(4).Value = If(cr(0).Attribute("title") Is Nothing OrElse cr(0).Attribute("title").Value = "", DBNull.Value, cr(0).Attribute("title").Value)
                    Else
                        comm.Parameters(3).Value = DBNull.Value
                        comm.Parameters(4).Value = DBNull.Value
                    End If
                    If cr.Count > 1 Then
                        comm.Parameters(5).Value = If(cr(1).Value <> "", cr(1).Value, DBNull.Value)
                        comm.Parameters(6).Value = If(cr(1).Attribute("title") Is Nothing OrElse cr(1).Attribute("title").Value = "", DBNull.Value, cr(1).Attribute("title").Value)
                    Else
                        comm.Parameters(5).Value = DBNull.Value
                        comm.Parameters(6).Value = DBNull.Value
                    End If

                    If cr.Count > 2 Then
                        comm.Parameters(7).Value = If(cr(2).Value <> "", cr(2).Value, DBNull.Value)
                        comm.Parameters(8).Value = If(cr(2).Attribute("title") Is Nothing OrElse cr(2).Attribute("title").Value = "", DBNull.Value, cr(2).Attribute("title").Value)
                    Else
                        comm.Parameters(7).Value = DBNull.Value
                        comm.Parameters(8).Value = DBNull.Value
                    End If
                    ' The meta element, its title element and the name attribute must all exist,
                    ' or this row throws and the loop stops.
                    comm.Parameters(9).Value = t.Element("parody").Element("meta").Element("title").Value
                    comm.Parameters(10).Value = t.Element("parody").Attribute("name").Value
                    ' Keywords is always written as NULL.
                    comm.Parameters(11).Value = DBNull.Value
                    comm.ExecuteNonQuery()
                Next
            Finally
                conn.Close()
            End Try
        End Sub
        ''' <summary>
        ''' Sorts the list in place with Caption's default comparison and changes EndTime on the
        ''' same objects, so the caller's list is both changed and returned.
        ''' </summary>
        Public Shared Function UnifyCaptions(captions As List(Of Caption)) As List(Of Caption)
            'Сортируем по времени
            captions.Sort()
            'Делаем каждую подпись нужной длины
            For i = 0 To captions.Count - 1
                ' Each word allows half a second, with a floor of one second: "hello big world" at
                ' 10 gets end 11.5, and a single word at 10 gets 11.
                captions(i).EndTime = captions(i).StartTime + Math.Max(Regex.Matches(captions(i).Content, "\w+").Count * 0.5, 1)
            Next
            'Избегаем наложения в последующих действиях
            For i = 0 To captions.Count - 2
                ' Any overlap is clipped to the next start. If the next caption starts at 11, the
                ' 11.5 end becomes 11, so captions never overlap after sorting.
                If captions(i).EndTime > captions(i + 1).StartTime Then
                    captions(i).EndTime = captions(i + 1).StartTime
                End If
            Next
            Return captions
        End Function
        Public Shared Function Import(Filename As String) As List(Of XDocument)
            Dim csb As New OleDbConnectionStringBuilder
            csb.DataSource = Filename
            csb.Provider = "Microsoft.ACE.OLEDB.16.0"
            Dim conn = New OleDbConnection(csb.ConnectionString)
            conn.Open()
            Try
                Dim r As New List(Of XDocument)
                Dim Reader = New OleDbCommand("select * from [templates];", conn).ExecuteReader

                Try
                    While Reader.Read
                        Dim template As New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
                        Dim parody As New XElement("parody",
                                                   New XAttribute("source", Reader("input")),
                                                   New XAttribute("output", Reader("output")),
                                                   New XAttribute("name", Reader("name")))
                        Dim capt = Reader("captions")
                        Dim captions As New List(Of Caption)
                        ' Stored captions are "start:text" pieces joined by a newline, "|" and a
                        ' newline, which is the format Export writes, or NULL when there are none.
                        For Each c In If(IsDBNull(capt), New String() {}, Split(capt, vbNewLine + "|" + vbNewLine))
                            ' Only the first colon separates the start from the text, so the text
                            ' may itself contain colons. A piece without a colon makes Substring
                            ' throw.
                            Dim cstart = c.Substring(0, c.IndexOf(":"))
                            Dim ctext = c.Substring(c.IndexOf(":") + 1)
                            ' The start is parsed with the invariant culture, so a "." decimal
                            ' separator is expected regardless of the machine locale.
                            captions.Add(New Caption With {.Content = ctext, .StartTime = Double.Parse(cstart, CultureInfo.InvariantCulture)})
                        Next
                        Dim unicapt = UnifyCaptions(captions)
                        parody.Add(unicapt.Select(Function(x) New XElement("caption", New XAttribute("start", x.StartTime), New XAttribute("end", x.EndTime), x.Content)))
                        ' Three credit elements are always added in column order, whether or not
                        ' their columns hold values.
                        parody.Add(New XElement("credit", New XAttribute("title", Reader("credits1 title")), Reader("credits1")))
                        parody.Add(New XElement("credit", New XAttribute("title", Reader("credits2 title")), Reader("credits2")))
                        parody.Add(New XElement("credit", New XAttribute("title", Reader("credits3 title")), Reader("credits3")))

                        Dim meta = New XElement("meta")
                        ' Meta is attached before its title is added; because the same element
                        ' object is referenced, the title still ends up inside parody.
                        parody.Add(meta)
                        meta.Add(New XElement("title", Reader("title")))
                        template.Add(parody)
                        r.Add(template)
                    End While
                Finally
                    ' The reader is closed in its own Finally before the outer Finally closes the
                    ' connection.
                    Reader.Close()
                End Try
                Return r
            Finally
                conn.Close()
            End Try
        End Function
    End Class
End Module
