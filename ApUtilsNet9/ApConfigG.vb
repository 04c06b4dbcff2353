Imports System.IO
Imports System.Runtime.Serialization

Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Windows.Forms

''' <summary>
''' Erweitert die Klasse <see cref="ApConfigBasic">ApConfigBasic</see>
''' </summary>
Public Class ApConfigG
    Inherits ApConfigBasic


    ''' <summary>
    ''' Shows the text in a message box unless the inherited bSilent flag is set, in which case the
    ''' text goes to the log and no dialog appears. In silent mode, or if anything throws (the
    ''' exception is swallowed), the function is never assigned and returns DialogResult's zero
    ''' value, None, so callers must not treat that as a user choice.
    ''' </summary>
    Public Shared Function ShowMessage(sMsg As String, Optional sTitle As String = "", Optional buttons As MessageBoxButtons = MessageBoxButtons.OK,
                                       Optional icon As MessageBoxIcon = MessageBoxIcon.None, Optional defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1,
                                       Optional options As MessageBoxOptions = 0, Optional bAddTime As Boolean = False,
                                       Optional nTime As Long = -1) As System.Windows.Forms.DialogResult
        Dim nStart As Long = DateTime.Now.Ticks
        Try
            If Not bSilent Then
                If bAddTime Then
                    sMsg = sMsg & " @" & DateTime.Now
                End If
                If nTime > 0 Then
                    ' Ticks count 100-nanosecond units, so dividing by 10,000,000 yields seconds
                    ' as a Double; a start tick 25,000,000 ticks earlier appends " ds=2.5s". Any
                    ' nTime of zero or below skips this suffix.
                    sMsg = sMsg & " ds=" & (DateTime.Now.Ticks - nTime) / 10000000 & "s"
                End If
                If sTitle <> "" Then
                    ShowMessage = MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                Else
                    ' With no caption given, the title becomes the executing assembly's file path
                    ' followed by its version.
                    sTitle = System.Reflection.Assembly.GetExecutingAssembly.Location & ", " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
                    ShowMessage = MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                End If
            Else
                write2Log(sMsg, True, True)
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Selects the combo item matching sText and returns its index; returns -1 when the text was
    ''' appended and selected, -2 when nothing matched and bAdd is False, and -3 on any exception.
    ''' Both sides are trimmed before comparing, and case is ignored unless bCaseSensitive is set.
    ''' </summary>
    Public Shared Function cboSetText(ByVal cboBox As ComboBox, ByVal sText As String, Optional ByVal bCaseSensitive As Boolean = False,
                                      Optional ByVal bAdd As Boolean = False) As Integer
        Dim nStart As Long = DateTime.Now.Ticks
        Dim bFound As Boolean = False
        Try
            Dim test As String
            Dim item As String
            Dim i As Integer
            Dim nCount As Integer
            If Not bCaseSensitive Then
                ' For example "  abc " becomes "ABC" and matches an item " Abc" in
                ' case-insensitive mode.
                test = UCase(sText).Trim
            Else
                test = sText.Trim
            End If
            nCount = cboBox.Items.Count
            bFound = False
            If nCount = 0 Then
                If bAdd Then
                    cboBox.Items.Add(sText)
                    cboBox.SelectedIndex = cboBox.Items.Count - 1
                    cboSetText = -1
                Else
                    cboSetText = -2
                End If
            Else
                For i = 0 To nCount - 1
                    ' An item that is not a String makes this cast throw, which ends the search
                    ' and returns -3.
                    item = CType(cboBox.Items.Item(i), String).Trim
                    If Not bCaseSensitive Then
                        item = UCase(item)
                    End If
                    ' The first match wins, so with duplicate items the lowest index is selected.
                    If item.Equals(test) Then
                        cboSetText = i
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then
                    cboBox.SelectedIndex = cboSetText
                Else
                    If bAdd Then
                        cboBox.Items.Add(sText)
                        cboBox.SelectedIndex = cboBox.Items.Count - 1
                        cboSetText = -1
                    Else
                        ' When nothing matches, the first item is still selected even though -2 is
                        ' returned.
                        cboBox.SelectedIndex = 0
                        cboSetText = -2
                    End If
                End If
            End If

        Catch ex As Exception
            cboSetText = -3
        End Try
    End Function
    ''' <summary>
    ''' Builds a flat list of the form's leaf controls by walking each top-level control through
    ''' GetControls. On an exception the list built so far is still returned.
    ''' </summary>
    Public Shared Function GetFormControls(oForm As Form) As ArrayList
        Dim nStart As Long = DateTime.Now.Ticks
        GetFormControls = New ArrayList
        Try
            For Each cControl As Control In oForm.Controls
                GetControls(cControl, GetFormControls)
            Next
        Catch ex As Exception
        Finally
            ' Timing is logged only when bit 0 of ProgDebugLevel is set.
            If (ProgDebugLevel And 1) = 1 Then write2Log("GetFormControls:", True, nStart)
        End Try

    End Function

    ''' <summary>
    ''' Adds to arList only controls that have no children, recursing through any control that does;
    ''' a Panel holding two Buttons contributes the two Buttons but not the Panel. A container
    ''' passed in with no children is added itself.
    ''' </summary>
    Public Shared Sub GetControls(cContainer As Control, arList As ArrayList)
        If Not cContainer.Controls Is Nothing Then
            If cContainer.Controls.Count > 0 Then
                Dim cControl As Control
                For Each cControl In cContainer.Controls
                    If cControl.Controls.Count > 0 Then
                        GetControls(cControl, arList)
                    Else
                        arList.Add(cControl)
                    End If
                Next
            Else
                arList.Add(cContainer)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Serializes o as SOAP into sPath, replacing any existing file because of FileMode.Create.
    ''' Returns False on any failure after closing the stream, which can leave a partly written file
    ''' behind.
    ''' </summary>
    Public Shared Function saveToSoap(sPath As String, o As Object) As Boolean
        Dim out As FileStream = Nothing
        Try
            out = New FileStream(sPath, FileMode.Create)
            Dim ctx As StreamingContext = New StreamingContext(StreamingContextStates.File)
            Dim soapf As SoapFormatter = New SoapFormatter(Nothing, ctx)
            soapf.Serialize(out, o)
            out.Close() : out = Nothing
            saveToSoap = True
        Catch ex As Exception
            saveToSoap = False
            If out IsNot Nothing Then
                out.Close() : out = Nothing
            End If
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Opens an existing file and deserializes its SOAP content, returning Nothing on any failure,
    ''' so callers must check for Nothing before casting the result.
    ''' </summary>
    Public Shared Function loadFromSoap(sPath As String) As Object
        Dim instream As FileStream = Nothing
        Try
            instream = New FileStream(sPath, FileMode.Open)

            ' Creates a new SoapFormatter object to deserialize the object
            Dim ctx As StreamingContext = New StreamingContext(StreamingContextStates.File)
            Dim soapf As SoapFormatter = New SoapFormatter(Nothing, ctx)
            loadFromSoap = soapf.Deserialize(instream)
            instream.Close()
        Catch ex As Exception
            loadFromSoap = Nothing
            If instream IsNot Nothing Then
                instream.Close()
            End If
        End Try

    End Function

End Class
