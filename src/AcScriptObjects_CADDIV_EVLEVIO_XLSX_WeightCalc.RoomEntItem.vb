' Holds the room block reference of a drawing and the rows of the spreadsheet room list.
' RoomEntItem reads four attributes of the block reference in its constructor and is valid only
' when all four are non-empty; it also builds the result sheet name from room number and name.
' XlsRoomListItem reads one row of the room list sheet. Its shared getXlsContent fills a shared
' list with the valid rows and replaces any list from an earlier call.
Partial Public Class AcScriptObjects_CADDIV_EVLEVIO_XLSX_WeightCalc

    Private Class RoomEntItem
        Private pEnt As Teigha.DatabaseServices.Entity = Nothing
        Private pRoomNumber As String = ""
        Private pRoomName As String = ""
        Private pDeck As String = ""
        Private pProj As String = ""
        ''' <summary>
        ''' Set to True only when the attribute read succeeds and none of the four values is empty.
        ''' </summary>
        Private pIsValid As Boolean = False

        Public Sub New(ByRef Ent As Teigha.DatabaseServices.Entity, ByRef TrAct As Teigha.DatabaseServices.Transaction)

            pEnt = Ent
            Try
                ' The cast fails for anything that is not a block reference. The Catch reports it
                ' and leaves the item invalid.
                Dim sAttColl As Teigha.DatabaseServices.AttributeCollection = CType(pEnt, Teigha.DatabaseServices.BlockReference).AttributeCollection
                pRoomNumber = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, sAttColl, "ROOMNUMBER")
                pRoomName = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, sAttColl, "ROOMNAME")
                pDeck = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, sAttColl, "DECK")
                pProj = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, sAttColl, "PROJECT")

                ' Collects the names of all empty attributes, for example 'ROOMNAME,DECK,', which
                ' the message shows without its trailing comma.
                Dim missingValueNames As String = ""
                If String.IsNullOrEmpty(pRoomNumber) Then missingValueNames &= "ROOMNUMBER,"
                If String.IsNullOrEmpty(pRoomName) Then missingValueNames &= "ROOMNAME,"
                If String.IsNullOrEmpty(pDeck) Then missingValueNames &= "DECK,"
                If String.IsNullOrEmpty(pProj) Then missingValueNames &= "PROJECT,"

                If String.IsNullOrEmpty(missingValueNames) = True Then
                    pIsValid = True
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Attributsauswertung von Raumblock, fehlende Werte (" & missingValueNames.TrimEnd(",") & ").")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating attributes from room block, missing values (" & missingValueNames.TrimEnd(",") & ").")
                    End If
                    pIsValid = False
                End If

            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Attributsauswertung von Raumblock.", ex)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating attributes from room block.", ex)
                End If
                pIsValid = False
            End Try

        End Sub

        Public ReadOnly Property isValid As Boolean
            Get
                Return pIsValid
            End Get
        End Property

        ''' <summary>
        ''' The caller compares this handle to skip the room block while collecting material
        ''' entities.
        ''' </summary>
        Public ReadOnly Property EntHandle() As Teigha.DatabaseServices.Handle
            Get
                Return pEnt.Handle

            End Get
        End Property

        Public ReadOnly Property RoomNumber As String
            Get
                Return pRoomNumber
            End Get
        End Property

        Public ReadOnly Property RoomName As String
            Get
                Return pRoomName
            End Get
        End Property

        Public ReadOnly Property Project As String
            Get
                Return pProj
            End Get
        End Property

        Public ReadOnly Property Deck As String
            Get
                Return pDeck
            End Get
        End Property

        ''' <summary>
        ''' Joins the trimmed room number and name with '_', so ' 101 ' and 'Galley' give
        ''' '101_Galley'. The caller uses this, ignoring case, to find or create the result sheet.
        ''' </summary>
        Public Function getXlsSheetName() As String
            Return pRoomNumber.Trim & "_" & pRoomName.Trim
        End Function

    End Class

    Private Class XlsRoomListItem
        ''' <summary>
        ''' Header is in row 1 and data starts in row 2.
        ''' </summary>
        Private Const pNameRowID As Integer = 1
        Private Const pFirstDataRowID As Integer = 2

        Private pRowID As Integer = -1
        Private pProject As String = ""
        Private pDeck As String = ""
        Private pRoomNumber As String = ""
        Private pRoomName As String = ""
        Private pM2 As Double = -1

        Private Shared pList As List(Of XlsRoomListItem) = Nothing

        ''' <summary>
        ''' Reads project, deck, room number and name from columns A to D as trimmed text, and the
        ''' area from column E, which is -1 when empty.
        ''' </summary>
        Public Sub New(ByRef Sheet As OfficeOpenXml.ExcelWorksheet, RowID As Integer)

            pRowID = RowID
            pProject = getXlsValue_STR(Sheet, RowID, 1)
            pDeck = getXlsValue_STR(Sheet, RowID, 2)
            pRoomNumber = getXlsValue_STR(Sheet, RowID, 3)
            pRoomName = getXlsValue_STR(Sheet, RowID, 4)
            pM2 = getXlsValue_DBL(Sheet, RowID, 5)

        End Sub

        ''' <summary>
        ''' Column E is not checked, so a row with all four text columns filled is valid.
        ''' </summary>
        Public ReadOnly Property isValid As Boolean
            Get
                Return (String.IsNullOrEmpty(pProject) = False AndAlso String.IsNullOrEmpty(pDeck) = False AndAlso
                        String.IsNullOrEmpty(pRoomNumber) = False AndAlso String.IsNullOrEmpty(pRoomName) = False)
            End Get
        End Property

        ''' <summary>
        ''' Reads from row 2 downwards and stops at the first row whose column A is empty, so a gap
        ''' ends the list even if more rows follow. Rows with column A filled but another text
        ''' column empty are skipped without stopping. An empty sheet has no Dimension and lands in
        ''' the Catch, which returns False.
        ''' </summary>
        Public Shared Function getXlsContent(ByRef Sheet As OfficeOpenXml.ExcelWorksheet) As Boolean

            Dim res As Boolean = True
            Try
                pList = New List(Of XlsRoomListItem)
                ' Going one row past the used range ensures the loop reaches an empty row and ends
                ' there.
                Dim lastRowID As Integer = Sheet.Dimension.End.Row + 1
                For xRowID = pFirstDataRowID To lastRowID
                    If Sheet.GetValue(xRowID, 1) IsNot Nothing Then
                        Dim tmpListItem As New XlsRoomListItem(Sheet, xRowID)
                        If tmpListItem.isValid = True Then
                            pList.Add(tmpListItem)
                        End If
                    Else
                        Exit For
                    End If
                Next
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Tabelle '" & Sheet.Name & "'.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error importing sheet '" & Sheet.Name & "'.")
                End If
                res = False
            End Try

            Return res

        End Function

    End Class

End Class
