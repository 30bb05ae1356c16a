' Edits a table of frame control points in a grid and moves it between the grid, XML files and a
' device reached through text commands. FcpList is the shared state: GetFcpListFromGui fills it
' from the grid before saving or sending, and PutFcpListToGui redraws the grid after loading from
' a file or the device. Every device command is "#", the serial from mIniParams, a four-letter
' code, an optional hex payload and a line feed. A reply counts as success only when Error_Text
' stays empty and the answer is "OK" or has the expected hex length.
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Public Class fFcpDialog

    ''' <summary>
    ''' XmlSerializer writes each public field as an element named after the field, with decimal
    ''' values.
    ''' </summary>
    <Serializable>
    Public Structure FCP
        Public Id As Byte
        Public Condition As Byte
        Public FramePeriod As UShort
        Public FramesRequested As UShort
        Public FrameCounter As UInteger
    End Structure
    ''' <summary>
    ''' Each read replaces the whole array by ReDim, so no entries survive from an earlier load.
    ''' </summary>
    Dim FcpList As FCP() ' Array with up to 256 entries

    ''' <summary>
    ''' The caller must set both fields before any device button is used, since every command reads
    ''' the serial and goes through RemoteCmd.
    ''' </summary>
    Public ComInterface As clComInterface
    Public mIniParams As IniParams

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim Answer As String = ""
        Dim Error_Text As String = ""

        ' Start freerunning frame mode
        ComInterface.RemoteCmd("#" + mIniParams.Serial + "RFCP" + vbLf, Answer, Error_Text)

        ' A non-empty Error_Text is checked before the answer, so a transport error is reported
        ' even if some answer text came back.
        If Error_Text <> "" Then
            MsgBox("Error: " + Error_Text)
        Else
            If Answer <> "OK" Then
                MsgBox("Failed: " + Answer)
            Else
                MsgBox("Device is running in FC mode.")
            End If
        End If

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' The grid is read first, so the file holds what is displayed, with Ids renumbered by row.
        GetFcpListFromGui()
        Dim Serializer As XmlSerializer

        SaveFileDialog1.FileName = System.Windows.Forms.Application.StartupPath
        If SaveFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        Dim writer As StreamWriter = New StreamWriter(SaveFileDialog1.FileName)
        Serializer = New XmlSerializer(GetType(FCP()))
        Serializer.Serialize(writer, FcpList)

        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes one FCP element by hand, each field as fixed-width uppercase hex; for example a
    ''' FramePeriod of 500 becomes "01F4" and a FrameCounter of 5 becomes "00000005".
    ''' </summary>
    Private Function FcpToXmlString(Fcp As FCP) As String
        Dim Result As String = ""

        Result += "<FCP>" + vbCrLf
        Result += "   <Id>"
        Result += Fcp.Id.ToString("X02")
        Result += "</Id>" + vbCrLf
        Result += "   <Condition>"
        Result += Fcp.Condition.ToString("X02")
        Result += "</Condition>" + vbCrLf
        Result += "   <FramePeriod>"
        Result += Fcp.FramePeriod.ToString("X04")
        Result += "</FramePeriod>" + vbCrLf
        Result += "   <FramesRequested>"
        Result += Fcp.FramesRequested.ToString("X04")
        Result += "</FramesRequested>" + vbCrLf
        Result += "   <FrameCounter>"
        Result += Fcp.FrameCounter.ToString("X08")
        Result += "</FrameCounter>" + vbCrLf
        Result += "</FCP>" + vbCrLf

        Return Result
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        OpenFileDialog1.FileName = System.Windows.Forms.Application.StartupPath
        If OpenFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        Dim reader As StreamReader = New StreamReader(OpenFileDialog1.FileName)
        Dim Deserializer As XmlSerializer = New XmlSerializer(GetType(FCP()))
        ' The loaded file replaces the whole list, and its Id values are shown unchanged until the
        ' grid is read back. A file that is not an FCP list is reported and changes nothing.
        Try
            Me.FcpList = DirectCast(Deserializer.Deserialize(reader), FCP())
        Catch ex As Exception
            MsgBox("Failed: " + ex.Message)
            Exit Sub
        Finally
            reader.Close()
        End Try

        PutFcpListToGui()
    End Sub

    ''' <summary>
    ''' The last grid row is skipped, which is the blank row for new entries: 4 rows give ReDim(2),
    ''' so entries 0 to 2. Ids come from the row position, not column 0. An empty cell converts to
    ''' 0. Text that is not a number throws, and so does a period or frame count above 65535 when it
    ''' is narrowed to UShort. The send path catches these exceptions.
    ''' </summary>
    Private Sub GetFcpListFromGui()
        ' Put current display to the FcpList array
        ReDim FcpList(DataGridView1.Rows.Count - 2)
        For i As Integer = 0 To (DataGridView1.Rows.Count - 2)
            FcpList(i).Id = CByte(i)
            FcpList(i).FramePeriod = CUInt(DataGridView1.Rows(i).Cells(1).Value)
            ' A label that does not match any known text becomes condition 0.
            FcpList(i).Condition = CByte(ConditionFromString(CStr(DataGridView1.Rows(i).Cells(2).Value)))
            FcpList(i).FramesRequested = CUInt(DataGridView1.Rows(i).Cells(3).Value)
            FcpList(i).FrameCounter = CUInt(DataGridView1.Rows(i).Cells(4).Value)
        Next
    End Sub

    ''' <summary>
    ''' Grid columns run Id, period, condition label, frames requested, counter, which is not the
    ''' structure's field order. Clearing the grid first means a load replaces the rows instead of
    ''' adding to them.
    ''' </summary>
    Private Sub PutFcpListToGui()
        ' Put FCP list to the display
        Dim i As Integer
        Dim row(4) As Object
        DataGridView1.Rows.Clear()
        For i = 0 To (FcpList.Length - 1)
            row(0) = FcpList(i).Id
            row(1) = FcpList(i).FramePeriod
            row(2) = ConditionToString(FcpList(i).Condition)
            row(3) = FcpList(i).FramesRequested
            row(4) = FcpList(i).FrameCounter
            DataGridView1.Rows.Add(row)
        Next
    End Sub

    ''' <summary>
    ''' Values above 3 are shown as "unconditional". Reading the grid back therefore saves them as
    ''' 0.
    ''' </summary>
    Private Function ConditionToString(Condition As Integer) As String
        Select Case Condition
            Case 0
                Return "unconditional"
            Case 1
                Return "fixed number"
            Case 2
                Return "T0 trigger"
            Case 3
                Return "T1 trigger"
            Case Else
                Return "unconditional"
        End Select
    End Function

    Private Function ConditionFromString(ConditionString As String) As Integer
        Select Case ConditionString
            Case "unconditional"
                Return 0
            Case "fixed number"
                Return 1
            Case "T0 trigger"
                Return 2
            Case "T1 trigger"
                Return 3
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The device table is cleared before any entry is sent. If a send fails midway, the device
    ''' keeps only the entries already accepted. FrameCounter is never sent.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Send FCP list to controller
        Dim i As Integer
        Dim Msg As String
        Dim Answer As String = ""
        Dim Error_Text As String = ""

        Try
            ' Put current display to the FcpList array
            GetFcpListFromGui()

            ' Clear FCP table on controller
            ComInterface.RemoteCmd("#" + mIniParams.Serial + "CFCP" + vbLf, Answer, Error_Text)

            If Error_Text <> "" Then
                MsgBox("Error: " + Error_Text)
                Exit Sub
            End If
            If Answer <> "OK" Then
                MsgBox("Failed: " + Answer)
                Exit Sub
            End If

            ' Setup FCP table on controller
            For i = 0 To (FcpList.Length - 1)
                ' For example, index 1, condition 2, period 500 and 10 frames requested give "01"
                ' "02" "01F4" "000A", so the payload is "010201F4000A".
                Msg = i.ToString("X02") +
                      FcpList(i).Condition.ToString("X02") +
                      FcpList(i).FramePeriod.ToString("X04") +
                      FcpList(i).FramesRequested.ToString("X04")
                ComInterface.RemoteCmd("#" + mIniParams.Serial + "SFCP" + Msg + vbLf, Answer, Error_Text)
                If Error_Text <> "" Then
                    MsgBox("Error: " + Error_Text)
                    Exit Sub
                End If
                If Answer <> "OK" Then
                    MsgBox("Failed: " + Answer)
                    Exit Sub
                End If
            Next
            MsgBox("FCP sent to device.")
        Catch ex As Exception
            ' This message covers any exception in the block, including bad grid cells and errors
            ' thrown by RemoteCmd.
            MsgBox("At least one control point was invalid.", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' The count is read first, and then one GFCP request is sent for each index.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ' Get FCP list from the controller
        ' First check number of list entries
        Dim i As Integer
        Dim N As Integer = 0
        Dim Answer As String = ""
        Dim Error_Text As String = ""

        ComInterface.RemoteCmd("#" + mIniParams.Serial + "GNMP" + vbLf, Answer, Error_Text)
        If Error_Text <> "" Then
            MsgBox("Error: " + Error_Text)
            Exit Sub
        End If
        ' The count reply must be exactly two characters. "0A" parses as hex to 10 entries.
        If Answer.Length <> 2 Then
            MsgBox("Failed: " + Answer)
            Exit Sub
        End If

        N = Integer.Parse(Answer, NumberStyles.AllowHexSpecifier)

        ' Then list all entries for now
        ReDim FcpList(N - 1)
        For i = 0 To N - 1
            ComInterface.RemoteCmd("#" + mIniParams.Serial + "GFCP" + i.ToString("X02") + vbLf, Answer, Error_Text)
            If Error_Text <> "" Then
                MsgBox("Error: " + Error_Text)
                ' Leaving early keeps the partly filled FcpList and does not redraw the grid.
                Exit Sub
            End If
            FcpList(i).Id = CByte(i)
            ' The answer holds condition (2), period (4), frames requested (4) and frame counter
            ' (8) hex digits, 18 in total, with no index. A shorter answer, such as "ERR", fails.
            If Answer.Length < 18 Then
                MsgBox("Failed: " + Answer)
                Exit Sub
            End If
            ' For example, "0201F4000A00000005" gives condition 2, period 500, frames requested 10
            ' and frame counter 5.
            FcpList(i).Condition = Byte.Parse(Answer.Substring(0, 2), NumberStyles.AllowHexSpecifier)
            FcpList(i).FramePeriod = UShort.Parse(Answer.Substring(2, 4), NumberStyles.AllowHexSpecifier)
            FcpList(i).FramesRequested = UShort.Parse(Answer.Substring(6, 4), NumberStyles.AllowHexSpecifier)
            FcpList(i).FrameCounter = UInteger.Parse(Answer.Substring(10, 8), NumberStyles.AllowHexSpecifier)
        Next

        PutFcpListToGui()
    End Sub
End Class
