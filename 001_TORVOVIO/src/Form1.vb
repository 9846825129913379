Public Class Form1
    ' declare some variables
    Dim Nr_ListBoxes As Integer = 0
    ''' <summary>
    ''' Holds the upper index of the generated list boxes, not their count. The form load resizes
    ''' this array from the options file.
    ''' </summary>
    Dim List_Boxes(1) As ListBox

    ' how the application will close
    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        Application.Exit()
    End Sub

    ' when the generate button is pressed
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' most of the error catching should be done at this point
        Label6.Text = ""

        Try
            ' Error catching

            If (ProjectName.Text = "") Then
                MsgBox("Enter a name for the project", MsgBoxStyle.DefaultButton1, "Warning!")
                Return
            End If

            ' disallow space character
            If (InStr(ProjectName.Text, " ")) Then
                MsgBox("Project name with space character is not allowed", MsgBoxStyle.DefaultButton1, "Warning!")
                Return
            End If

            ' disallow characters that have a meaning in a batch file
            If (ProjectName.Text.IndexOfAny("&|<>^%""()".ToCharArray()) <> -1) Then
                MsgBox("Project name with special characters is not allowed", MsgBoxStyle.DefaultButton1, "Warning!")
                Return
            End If

            ' check if a location was entered and that it doesn't have any space in it
            If (LocationFolder.Text = "") Then
                MsgBox("Enter a name for the location folder", MsgBoxStyle.DefaultButton1, "Warning!")
                Return
            End If

            If (InStr(LocationFolder.Text, " ")) Then
                MsgBox("Folder name with space character is not allowed", MsgBoxStyle.DefaultButton1, "Warning!")
                Return
            End If

            If (LocationFolder.Text.IndexOfAny("&|<>^%""()".ToCharArray()) <> -1) Then
                MsgBox("Folder name with special characters is not allowed", MsgBoxStyle.DefaultButton1, "Warning!")
                Return
            End If

            ' if here, then everything is fine

            Label6.Text = "Please Wait ..."

            ' to execute the commands a bat file will be written in this directory
            Dim filetorun As String = System.IO.Directory.GetCurrentDirectory() + "\temp.bat"
            ' True opens the file in append mode. The file is deleted after each run, so normally
            ' it holds only the line written here.
            Dim st As New System.IO.StreamWriter(filetorun, True)

            ' Arguments are joined by single spaces. The checks above keep the name and folder
            ' free of spaces and batch metacharacters, so each stays one argument.
            st.Write("call generatenewproject " & ProjectName.Text & " " & LocationFolder.Text & " ")

            ' write all of the list box selections
            For iselect As Integer = 0 To Nr_ListBoxes
                ' This runs from 0 through Nr_ListBoxes inclusive, because Nr_ListBoxes is the
                ' last index. Each group adds its selected item as one argument, in file order.
                st.Write(List_Boxes(iselect).SelectedItem + " ")
            Next
            st.WriteLine(" -NOVSS")

            ' Close flushes the text and releases the file before the batch file is started.
            st.Close()

            ' the generatenewproject.bat file will be executed, open or write the bat file
            Dim st2 As New System.Diagnostics.Process

            st2.StartInfo.FileName = "temp.bat"
            ' The relative name "temp.bat" and any relative calls inside it resolve against this
            ' directory.
            st2.StartInfo.WorkingDirectory = System.IO.Directory.GetCurrentDirectory()
            st2.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            st2.Start()
            ' This blocks until the script finishes. The batch file is then deleted, since it is
            ' read while it runs.
            st2.WaitForExit()
            st2.Dispose()

            System.IO.File.Delete(filetorun)
            Label6.Text = "Program executed successfully"

            ' The wizard closes after one successful run.
            Application.Exit()
        Catch ex As Exception
            Label6.Text = "Error : " & ex.Message
        End Try
    End Sub

    ' when the form is loaded
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim width_listbox As Integer = 0

        Try
            Label6.Text = ""

            ' this will reset the label
            Label6.Text = "Ready"

            ' AppWizard must have a file '.ini' with the same name in the directory and this must have all options
            Dim filePath As String = System.IO.Directory.GetCurrentDirectory() + "\AppWizard.ini"

            ' check if the file exist, then read the file
            If System.IO.File.Exists(filePath) = True Then
                Dim objReader As New System.IO.StreamReader(filePath)

                Dim All_String_This_Line As String = ""
                Dim All_String_List_Line As String = ""
                Dim is_number As String = ""
                Dim boxes As Integer = 0
                Dim left_start As Integer = 240
                Dim nr_lines As Integer = 0

                ' setup some labels
                Dim Selection_Labels(1) As Label


                ' read every line of the text file
                Do While objReader.Peek() >= 0
                    ' read the line then put it into All_String_This_Line
                    All_String_This_Line = objReader.ReadLine()
                    ' check if the line contains '## Nr_List_Boxes' which means find the number of listboxes
                    If ((Not String.IsNullOrEmpty(All_String_This_Line)) And (All_String_This_Line.IndexOf("## Nr_List_Boxes") <> -1) And (All_String_This_Line.IndexOf("//") = -1)) Then
                        ' read every character of the line
                        For Each c As Char In All_String_This_Line
                            ' check if the current character is a number
                            If (IsNumeric(c) = True) Then
                                ' if it is a number then add this to the number
                                is_number = is_number & c
                            End If
                        Next
                        ' store the number
                        Nr_ListBoxes = Int(is_number) - 1

                        ' change the list and label length based upon the nr_listbox
                        ReDim List_Boxes(Nr_ListBoxes)
                        ' ReDim without Preserve clears both arrays. The "## Nr_List_Boxes" line
                        ' must therefore come before any "## title" line. Every digit on that line
                        ' is joined, so "## Nr_List_Boxes 3" gives 3 groups and Nr_ListBoxes = 2.
                        ReDim Selection_Labels(Nr_ListBoxes)
                        ' setting the is_number variable back to ""
                        is_number = ""
                        ' if the text includes '## width' which indicates the width of the listbox
                    ElseIf ((Not String.IsNullOrEmpty(All_String_This_Line)) And (All_String_This_Line.IndexOf("## width") <> -1) And (All_String_This_Line.IndexOf("//") = -1)) Then
                        ' read every character of the line
                        For Each c As Char In All_String_This_Line
                            ' check if the current character is a number
                            If (IsNumeric(c) = True) Then
                                is_number = is_number & c ' if it is a number then add this to the number
                            End If
                        Next
                        ' store the number - width of the listbox
                        width_listbox = Int(is_number)
                        ' setting the is_number variable back to ""
                        is_number = ""
                    ElseIf ((Not String.IsNullOrEmpty(All_String_This_Line)) And (All_String_This_Line.IndexOf("## title") <> -1) And (All_String_This_Line.IndexOf("//") = -1)) Then
                        ' read everything after the ## title text
                        All_String_List_Line = Replace(All_String_This_Line, "## title", "").Trim
                        ' create a new label
                        Dim selection_label As New Label
                        ' The label is sized at 6 px per title character, so a 10-character title
                        ' is 60 px wide.
                        selection_label.Size = New Size(All_String_List_Line.Length * 6, 20)
                        ' Groups start at x = 240, right of the fixed text boxes. Each "## end
                        ' listbox" moves the start right by the larger of the list width and the
                        ' title width, plus 10. For example, width 120 with a 25-character title
                        ' (150 px) moves the next group from 240 to 400.
                        selection_label.Location = New Point(left_start, 30)
                        selection_label.Name = "Label" & boxes
                        selection_label.Text = All_String_List_Line
                        ' Item lines go to List_Boxes(boxes), the group opened by the latest "##
                        ' title", until "## end listbox" advances boxes. Any line containing "//"
                        ' anywhere is skipped.
                        Selection_Labels(boxes) = selection_label
                        ' add the new label to the form
                        Me.Controls.Add(selection_label)
                        ' create a new listbox
                        Dim listbox1 As New ListBox
                        ' This uses the most recent "## width" value. A group that comes before
                        ' any "## width" line gets width 0.
                        listbox1.Size = New Size(width_listbox, 100)
                        listbox1.Location = New Point(left_start, 50)
                        listbox1.Name = "ListBox" & boxes
                        listbox1.Text = All_String_List_Line
                        List_Boxes(boxes) = listbox1
                        ' add the new listbox to the form
                        Me.Controls.Add(listbox1)
                        ' setting the is_number variable back to ""
                        is_number = ""
                    ElseIf ((Not String.IsNullOrEmpty(All_String_This_Line)) And (All_String_This_Line.IndexOf("## end listbox") <> -1) And (All_String_This_Line.IndexOf("//") = -1)) Then
                        ' size to separate for each listbox
                        left_start += Math.Max(width_listbox, All_String_List_Line.Length * 6) + 10
                        ' next listbox
                        boxes += 1
                    ElseIf ((Not String.IsNullOrEmpty(All_String_This_Line)) And (All_String_This_Line.IndexOf("//") = -1)) Then
                        ' adding items to the listbox
                        List_Boxes(boxes).Items.Add(All_String_This_Line)
                        nr_lines += 1
                    End If
                Loop

                ' listbox must have a selection
                For iii As Integer = 0 To Nr_ListBoxes
                    ' if the listbox is empty then do nothing
                    If (List_Boxes(iii).Items.Count <> 0) Then
                        ' Selecting the first item means the generate step always has a value to
                        ' write for each non-empty group.
                        List_Boxes(iii).SelectedIndex = 0
                    End If
                Next
                objReader.Close()
            Else
                ' the file does not exist - give a warning
                MsgBox("Could not find 'AppWizard.ini' file. Please make sure there is such a file in the same path as the 'AppWizard.exe' is located", MsgBoxStyle.DefaultButton1, "Warning!")
            End If
        Catch ex As Exception
            ' A header with no digits, or more titles than declared groups, throws here. Controls
            ' already added stay on the form.
            MsgBox("Program could not be run.", MsgBoxStyle.DefaultButton1, "Warning!")
        End Try

    End Sub

    Private Sub TargetFamily_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' it's empty

    End Sub
End Class
