' Provides configuration helpers for the unique ID extension: ApConfigIDMgr extends ApConfigG with
' the configuration file name and a table-opening helper. The helper returns Nothing instead of
' throwing when a table is absent, and the editor extension relies on that to decide whether a
' layer key table takes part in ID naming. The conditional block holds shared helpers that show or
' log messages, select combo box entries, collect a form's leaf controls, and write or read
' objects as SOAP files.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.IO
Imports System.Windows.Forms
Imports ApUniqueIDMgr
Imports ESRI.ArcGIS.Geodatabase

' ApConfigG is built once, in ApUtilsNet9 (referenced); this repeat of it stays out of the build.
#If False Then
Public Class ApConfigG
    Inherits ApConfigBasic

    ''' <summary>
    ''' When bSilent is set, no dialog appears: the message is written to the log and the function
    ''' returns the default DialogResult (None). Any exception is swallowed with the same result, so
    ''' callers cannot tell a failed dialog from a silent one.
    ''' </summary>
    Shared Overloads Function ShowMessage(ByVal sMsg As String, Optional ByVal sTitle As String = "", Optional ByVal buttons As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.None, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal options As System.Windows.Forms.MessageBoxOptions = 0, Optional ByVal bAddTime As Boolean = False, Optional ByVal nTime As Long = -1) As System.Windows.Forms.DialogResult
        Dim ttt As Long = Date.Now.Ticks
        Try
            If Not bSilent Then
                If bAddTime Then
                    sMsg &= " @" & (Date.Now)
                End If
                If nTime > 0 Then
                    ' Ticks are 100 ns units, so dividing by 10,000,000 gives seconds; for
                    ' example, 25,000,000 ticks since nTime appends " ds=2.5s".
                    sMsg &= " ds=" & (Date.Now.Ticks - nTime) / 10000000 & "s"
                End If
                If sTitle <> "" Then
                    ShowMessage = MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                Else
                    ' With no title, the assembly path and version become the title.
                    sTitle = Reflection.Assembly.GetExecutingAssembly.Location + ", " + Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
                    ShowMessage = MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                End If
            Else
                write2Log(sMsg, True, -1, True)
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Return codes: the matched index when found, -1 when sText was added and selected, -2 when it
    ''' was not found and not added (the first item is then selected), and -3 on any error. For an
    ''' empty box with bAdd false, nothing is selected and the function returns 0, the same value as
    ''' a match at index 0.
    ''' </summary>
    Shared Function cboSetText(ByVal cboBox As System.Windows.Forms.ComboBox, ByVal sText As String, Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bAdd As Boolean = False) As Integer
        Dim i As Integer, n As Integer, nCnt As Integer
        Dim sX As String, sC As String
        Dim bFound As Boolean = False
        Dim ttt As Long = Date.Now.Ticks

        'If sText found in the cboBox, set index to it and return index
        'if error return -3
        Try
            ' Both sides are trimmed before comparing; without case sensitivity both are
            ' upper-cased, so " abc " matches an item "ABC ".
            If bCaseSensitive Then
                sC = sText.Trim
            Else
                sC = UCase(sText).Trim
            End If
            nCnt = cboBox.Items.Count
            bFound = False
            If nCnt = 0 Then
                If bAdd Then
                    cboBox.Items.Add(sText)
                    cboSetText = -1
                End If
            Else
                For i = 0 To nCnt - 1
                    ' Each item is converted with CStr, so an item that cannot convert to a string
                    ' raises an error and the function returns -3.
                    sX = CStr(cboBox.Items(i)).Trim
                    If Not bCaseSensitive Then sX = UCase(sX)
                    If sX.Equals(sC) Then
                        n = i
                        bFound = True
                        Exit For
                    End If
                Next i
                If bFound Then
                    cboBox.SelectedIndex = n
                    cboSetText = n
                Else
                    If bAdd Then
                        cboBox.Items.Add(sText)
                        ' The added item is selected at the last index, yet the return value is -1
                        ' rather than that index.
                        cboBox.SelectedIndex = cboBox.Items.Count - 1
                        cboSetText = -1
                    Else
                        cboBox.SelectedIndex = 0
                        cboSetText = -2
                    End If
                End If
            End If
        Catch ex As Exception
            cboSetText = -3
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns only leaf controls, in depth-first order of the form's control tree; if an error
    ''' occurs midway, the partially filled list is still returned.
    ''' </summary>
    Shared Function GetFormControls(ByVal oForm As Windows.Forms.Form) As ArrayList
        Dim ctrl As Windows.Forms.Control
        Dim arl As New ArrayList
        Dim ttt As Long = Date.Now.Ticks
        Try
            For Each ctrl In oForm.Controls
                GetControls(ctrl, arl)
            Next
        Catch mEx As Exception
        Finally
            If (ProgDebugLevel And 1) = 1 Then write2Log("GetFormControls:", True, ttt, True)
        End Try
        Return arl
    End Function
    ''' <summary>
    ''' A control with children is descended into and is not itself added; only controls without
    ''' children are added. When called directly on a control that has no children, that control
    ''' adds itself.
    ''' </summary>
    Shared Sub GetControls(ByVal cContainer As Windows.Forms.Control, ByVal arList As ArrayList)
        Dim ctlCur As Windows.Forms.Control

        'recursive function which adds Controls to an array list
        If cContainer.Controls IsNot Nothing Then 'add control to array list
            If cContainer.Controls.Count > 0 Then '--more controls to add
                For Each ctlCur In cContainer.Controls
                    If ctlCur.Controls.Count > 0 Then
                        GetControls(ctlCur, arList)
                    Else
                        arList.Add(ctlCur)
                    End If
                Next
            Else
                arList.Add(cContainer)
            End If
        End If
    End Sub
    ''' <summary>
    ''' FileMode.Create overwrites any existing file, and the object graph must be serializable. fs
    ''' is set to Nothing after a successful close so that Finally does not close it a second time;
    ''' any failure returns False.
    ''' </summary>
    Shared Function saveToSoap(ByVal sPath As String, ByVal o As Object) As Boolean
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(sPath, FileMode.Create)
            Dim context As StreamingContext = New StreamingContext(StreamingContextStates.File)
            Dim formatter As SoapFormatter = New SoapFormatter(Nothing, context)
            formatter.Serialize(fs, o)
            fs.Close()
            fs = Nothing
            saveToSoap = True
        Catch ex As Exception
            saveToSoap = False
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the file cannot be opened or deserialized, so callers must check for
    ''' Nothing before casting the result.
    ''' </summary>
    Shared Function loadFromSoap(ByVal sPath As String) As Object
        Dim fs As FileStream = Nothing
        Dim o As Object
        Dim formatter As SoapFormatter
        Try
            fs = New FileStream(sPath, FileMode.Open)
            Dim context As StreamingContext = New StreamingContext(StreamingContextStates.File)
            formatter = New SoapFormatter(Nothing, context)
            o = formatter.Deserialize(fs)
            fs.Close()
            loadFromSoap = o
        Catch ex As Exception
            loadFromSoap = Nothing
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

End Class
#End If

Public Class ApConfigIDMgr
    Inherits ApConfigG
    Public Const ConfigFileName As String = "ApUniqueIDConfig.xml"
    Public Shared ConfigNodeName As String

    Private Shared mUniqueIDs As ApUniqueIDMgr.UniqueIDs

    ''' <summary>
    ''' Used by OnCreateFeature to probe for the layer key table; a missing table yields Nothing,
    ''' and that disables the layer-key lookup.
    ''' </summary>
    Shared Function Try2OpenTable(ByVal pFeatureWorkspace As IFeatureWorkspace, ByVal sTableName As String) As ITable
        Try
            Try2OpenTable = pFeatureWorkspace.OpenTable(sTableName)
        Catch ex As Exception
            Try2OpenTable = Nothing
        End Try
    End Function
End Class
