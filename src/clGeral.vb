Imports System.IO
Imports System.Text

''' <summary>
''' Holds a date, a file path and the text read from that file. fData turns the stored date into a
''' quoted SQL literal. fOpenText reads the file named by Source into one pipe-delimited string and
''' an array of lines.
''' </summary>
Public Class clGeral
    Private mDateTime As Date
    Public Property dateTime As Date
        Get
            Return mDateTime
        End Get
        Set(ByVal value As Date)
            mDateTime = value
        End Set
    End Property

    Private mSource As String
    Public Property Source As String
        Get
            Return mSource
        End Get
        Set(ByVal value As String)
            mSource = value
        End Set
    End Property

    Private mReader As String
    Public Property reader As String
        Get
            Return mReader
        End Get
        Set(ByVal value As String)
            mReader = value
        End Set
    End Property

    Private mReaderArr() As String
    Public Property readerArr() As String()
        Get
            Return mReaderArr
        End Get
        Set(ByVal value() As String)
            mReaderArr = value
        End Set
    End Property

    Function fData(Optional ByVal comHora As Boolean = False) As String
        If comHora Then
            ' Both branches wrap the result in single quotes, so callers can splice it straight
            ' into SQL text.
            fData = "'" & Format(mDateTime, "yyyy-MM-dd HH:mm:ss.fff") & "'"
        Else
            fData = "'" & Format(mDateTime, "yyyy-MM-dd") & "'"
        End If
    End Function

    Public Sub fOpenText()
        ' Starting at -1 makes the count after the first pass equal the last index. Three lines
        ' give 2, so ReDim makes three slots. An empty file gives an empty array.
        Dim intFile As Integer = -1

        Dim sbText As New StringBuilder

        Dim strArray() As String

        If File.Exists(Source) Then
            Dim objReader As New StreamReader(Source)
            Do While objReader.Peek <> -1
                ' Each line is followed by a pipe, so lines a, b, c yield a|b|c|.
                sbText.Append(objReader.ReadLine + "|")
                intFile = intFile + 1
            Loop
            objReader.Close()
            ReDim strArray(intFile)
            intFile = 0
            objReader = New StreamReader(Source)
            Do While objReader.Peek <> -1
                strArray(intFile) = objReader.ReadLine()
                intFile = intFile + 1
            Loop
            objReader.Close()
            readerArr = strArray
            reader = sbText.ToString()
        Else
            ' A missing file clears reader but leaves readerArr as it was.
            reader = Nothing
        End If

    End Sub

End Class
