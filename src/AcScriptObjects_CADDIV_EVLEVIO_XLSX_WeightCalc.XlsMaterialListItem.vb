' Loads the material sheet into a shared list and looks up a material by category and type. Each
' item reads one row, taking category, material type, thickness, unit, kg per unit, density and
' comments from columns A to G. getXlsContent must run before findItem, because findItem walks the
' list it fills.
Partial Public Class AcScriptObjects_CADDIV_EVLEVIO_XLSX_WeightCalc

    Private Class XlsMaterialListItem
        ''' <summary>
        ''' Header is in row 2 and data starts in row 3.
        ''' </summary>
        Private Const pNameRowID As Integer = 2
        Private Const pFirstDataRowID As Integer = 3

        Private pRowID As Integer = -1
        Private pCategory As String = ""
        Private pMatType As String = ""
        ''' <summary>
        ''' Numeric fields read -1 when their cell is empty.
        ''' </summary>
        Private pThicknessM As Double = -1
        Private pUnit As String = ""
        Private pKgPerUnit As Double = -1
        Private pDensity As Double = -1
        Private pComments As String = ""

        Private Shared pList As List(Of XlsMaterialListItem) = Nothing

        Public Sub New(ByRef Sheet As OfficeOpenXml.ExcelWorksheet, RowID As Integer)

            pRowID = RowID
            pCategory = getXlsValue_STR(Sheet, RowID, 1)
            pMatType = getXlsValue_STR(Sheet, RowID, 2)
            pThicknessM = getXlsValue_DBL(Sheet, RowID, 3)
            pUnit = getXlsValue_STR(Sheet, RowID, 4)
            pKgPerUnit = getXlsValue_DBL(Sheet, RowID, 5)
            pDensity = getXlsValue_DBL(Sheet, RowID, 6)
            pComments = getXlsValue_STR(Sheet, RowID, 7)

        End Sub

        ''' <summary>
        ''' A row needs a category, a material type and a unit. The unit chooses the quantity column
        ''' in CadMatEntityItem.
        ''' </summary>
        Public ReadOnly Property isValid As Boolean
            Get
                Return (String.IsNullOrEmpty(pCategory) = False AndAlso String.IsNullOrEmpty(pMatType) = False AndAlso String.IsNullOrEmpty(pUnit) = False)
            End Get
        End Property

        Public ReadOnly Property MatType As String
            Get
                Return pMatType
            End Get
        End Property

        Public ReadOnly Property Thickness As Double
            Get
                Return pThicknessM
            End Get
        End Property

        Public ReadOnly Property Unit As String
            Get
                Return pUnit
            End Get
        End Property

        Public ReadOnly Property KgPerUnit As Double
            Get
                Return pKgPerUnit
            End Get
        End Property

        Public ReadOnly Property Density As Double
            Get
                Return pDensity
            End Get
        End Property

        Public ReadOnly Property Comments As String
            Get
                Return pComments
            End Get
        End Property

        ''' <summary>
        ''' Works like the room list scan: reads from row 3 until the first empty column A, skips
        ''' invalid rows and replaces the list on each call. Any exception gives False and a
        ''' message.
        ''' </summary>
        Public Shared Function getXlsContent(ByRef Sheet As OfficeOpenXml.ExcelWorksheet) As Boolean

            Dim res As Boolean = True
            Try
                pList = New List(Of XlsMaterialListItem)
                Dim lastRowID As Integer = Sheet.Dimension.End.Row + 1
                For xRowID = pFirstDataRowID To lastRowID
                    If Sheet.GetValue(xRowID, 1) IsNot Nothing Then
                        Dim tmpListItem As New XlsMaterialListItem(Sheet, xRowID)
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

        ''' <summary>
        ''' Matching ignores case. Stored values were already trimmed on read, so only the query is
        ''' trimmed; 'wall ' and 'steel' find a row 'WALL' and 'Steel'. When the sheet repeats a
        ''' pair, the first match wins. When nothing matches, the result is Nothing.
        ''' </summary>
        Public Shared Function findItem(Category As String, MatType As String) As XlsMaterialListItem
            Dim res As XlsMaterialListItem = Nothing

            Dim ctgX As String = Category.ToUpper.Trim
            Dim matX As String = MatType.ToUpper.Trim
            For Each item In pList
                If item.pCategory.ToUpper = ctgX AndAlso item.pMatType.ToUpper = matX Then
                    res = item
                    Exit For
                End If
            Next
            Return res
        End Function

    End Class

End Class
