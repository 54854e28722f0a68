' Wraps the ODBC driver manager and installer through Declare calls: instance methods add,
' configure or remove a data source, and a shared routine fills a ComboBox with data source names
' by fetching them one by one from an allocated environment handle, then freeing it.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Compatibility


Public Class ODBClib
    'DSN sur machine
    'Constantes API

    Const ODBC_ADD_DSN As Short = 1
    Const ODBC_CONFIG_DSN As Short = 2
    Const ODBC_REMOVE_DSN As Short = 3

    Public Const SQL_SUCCESS = 0
    Public Const SQL_FETCH_NEXT = 1

    Public Declare Function SQLDataSources Lib "ODBC32.DLL" (ByVal henv As IntPtr, ByVal fDirection As Short, ByVal szDSN As String, ByVal cbDSNMax As Short, ByRef pcbDSN As Short, ByVal szDescription As String, ByVal cbDescriptionMax As Short, ByRef pcbDescription As Short) As Short

    Public Declare Function SQLAllocEnv Lib "ODBC32.DLL" (ByRef env As IntPtr) As Short

    Public Declare Function SQLFreeEnv Lib "ODBC32.DLL" (ByVal env As IntPtr) As Short

    ' The attributes go as bytes: Mono cuts a String argument at its first NUL, and the pairs are NUL-separated.
    Private Declare Function SQLConfigDataSource Lib "ODBCCP32.DLL" Alias "SQLConfigDataSource" (ByVal hwndParent As Integer, ByVal fRequest As Integer, ByVal lpszDriver As String, ByVal lpszAttributes As Byte()) As Integer

    ' -----------------------------------------------------------
    ' MÉTHODES PUBLIQUES
    ' -----------------------------------------------------------

    Public Function CreerDSN(ByRef DriverODBC As String, ByRef Parametres As String) As Integer
        ' The trailing NUL ends the attribute bytes; the native result is returned unchanged,
        ' non-zero on success.
        Return SQLConfigDataSource(0, ODBC_ADD_DSN, DriverODBC, Text.Encoding.Default.GetBytes(Parametres & vbNullChar))
    End Function

    Public Function ModifDSN(ByRef DriverODBC As String, ByRef Parametres As String) As Integer
        Return SQLConfigDataSource(0, ODBC_CONFIG_DSN, DriverODBC, Text.Encoding.Default.GetBytes(Parametres & vbNullChar))
    End Function

    Public Function SupprimerDSN(ByRef DriverODBC As String, ByRef Parametres As String) As Integer
        Return SQLConfigDataSource(0, ODBC_REMOVE_DSN, DriverODBC, Text.Encoding.Default.GetBytes(Parametres & vbNullChar))
    End Function

    ' Fonction listant les Datasource systèmes installés
    Public Shared Sub ListeDSNdansComboBox(ByRef MaCombo As ComboBox, Optional ByRef FiltreDriver As String = "")

        Dim retval As Short
        Dim Source As New VB6.FixedLengthString(1024)
        Dim Desc As New VB6.FixedLengthString(1024)
        Dim SourceLen As Short
        Dim DescLen As Short
        Dim SourceSt As String
        Dim DescSt As String
        Dim env As IntPtr

        ' Failures below are skipped rather than raised, so the ComboBox can be left with a
        ' partial list.
        On Error Resume Next

        ' On vide la liste des Datasources
        MaCombo.Items.Clear()

        ' On ajoute l'item 'Aucun" dans la liste
        MaCombo.Items.Add("(Aucun)")

        ' Alloue la variable environnement pour récupérer le nom du driver
        If SQLAllocEnv(env) = -1 Then Exit Sub

        ' retval starts at 0, so the first fetch always runs; any non-zero return, such as the
        ' end-of-list code, stops the loop.
        Do Until retval <> 0
            ' Permet de récupérer le nom du driver
            Source.Value = Space$(1024)
            Desc.Value = Space$(1024)
            retval = SQLDataSources(env, SQL_FETCH_NEXT, Source.Value, 1024, SourceLen, Desc.Value, 1024, DescLen)

            ' The returned lengths cut the buffers: a 5-character name keeps the first 5 of the
            ' 1024 characters.
            SourceSt = Left$(Source.Value, SourceLen)
            DescSt = Left$(Desc.Value, DescLen)

            ' Skips names that are empty or all spaces; with SourceLen 0 both sides are empty.
            If SourceSt <> Space$(SourceLen) Then
                If FiltreDriver <> "" Then
                    ' InStr gives the 1-based position or 0, so any non-zero position counts as a
                    ' match; the filter is tested against the description, not the name.
                    If InStr(DescSt, FiltreDriver) Then
                        MaCombo.Items.Add(SourceSt)
                    End If
                Else
                    MaCombo.Items.Add(SourceSt)
                End If
            End If

            Application.DoEvents()
        Loop
        SQLFreeEnv(env)

        ' Selects "(Aucun)", which stays at index 0 ahead of every source.
        MaCombo.SelectedIndex = 0

    End Sub
End Class
