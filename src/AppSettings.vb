' Holds application-wide shared state: XML configuration objects, an OleDb command and reader,
' per-database passwords in a hashtable, and the current database name and path. It also holds a
' Jet OLE DB connection prefix that ends at "Data Source=", so a database path must be appended
' before use. RemoveNullChars strips embedded null characters from text.
Option Strict Off
Option Explicit On
Module AppSettings
    Public ConfigDocument As New System.Xml.XmlDocument
    Public CurrentNode As System.Xml.XmlNode
    Public NodeList As System.Xml.XmlNodeList
    Public RootElement As System.Xml.XmlElement
    Public CurrentAttribute As System.Xml.XmlAttribute
    Public DbCommand As System.Data.OleDb.OleDbCommand
    Public DbReader As System.Data.OleDb.OleDbDataReader
    ''' <summary>
    ''' Set when the module is first used, from the running assembly's location passed through the
    ''' form's path helper, plus the file name CodeLib.xml.
    ''' </summary>
    Public ConfigPath As String = MainForm.GetShortDirectoryPath(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\CodeLib.xml"
    Public CurrentDatabaseName As String = ""
    Public CurrentDatabasePath As String
    Public DatabasePasswords As System.Collections.Hashtable = New System.Collections.Hashtable
    Public ConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
    Public Languages() As String = {"ASP3/XHTML", "BAT", "C#", "C++.NET", "Coco", "HTML", "Java", "JavaScript", "PHP", "TeX", "VBNET", "XML/XSL", "SQL", "Regex", "Jay", "Pascal", "VS-C#", "TCL/TK", "ILAsm"}
    Public AppName As String = "fishCodeLib"
    Public IsBusy As Boolean = False

    Public Const Unset As Int32 = 0
    Public Const MaxCount As Int32 = 99999999

    Public Function RemoveNullChars(ByVal sText As String) As String
        Dim iPos As Integer = 1
        Dim sResult As String = sText
        Do While iPos > 0
            ' Each search resumes at the position just cleared, because removal shifts later
            ' characters down. For "a" & vbNullChar & "b", the null is found at 2, giving "a" &
            ' "b" = "ab". Empty input returns unchanged.
            iPos = InStr(iPos, sResult, vbNullChar, CompareMethod.Binary)
            If iPos > 0 Then
                sResult = Left(sResult, iPos - 1) & Right(sResult, Len(sResult) - iPos)
            End If
            ' Stops once the search position passes the end, as when the removed null was the last
            ' character.
            If iPos > sResult.Length Then Exit Do
        Loop
        Return sResult
    End Function

End Module
