''' <summary>
''' Does the part of the CAD program that drives the catalogue, and no more: it creates the class,
''' passes the licence given on the command line to HardDongle, initializes the catalogue on a
''' database plug-in (by name, with its file) or on the one chosen last, opens it and shows its
''' window.
'''   ObvaNex.Example materials KeyCode ProductKey [PluginName [File]]
''' The sale command does the same for the sale-estimate editor: the catalogue opened as above is
''' given to the editor as its library of materials, then the editor takes the licence,
''' initializes on the project file, opens it and shows its window.
'''   ObvaNex.Example sale KeyCode ProductKey ProjectFile [PluginName [File]]
''' </summary>
Module Program

    <STAThread()> _
    Function Main(ByVal Args As String()) As Integer
        If Args.Length >= 4 AndAlso Args(0) = "sale" Then Return Sale(Args)
        If Args.Length < 3 OrElse Args(0) <> "materials" Then
            Console.Error.WriteLine("ObvaNex.Example materials KeyCode ProductKey [PluginName [File]]")
            Console.Error.WriteLine("ObvaNex.Example sale KeyCode ProductKey ProjectFile [PluginName [File]]")
            Return 2
        End If
        Application.EnableVisualStyles()
        Using Materials As New Materials_Class
            Try
                ' The host passes the version of the catalogue it was built against.
                Dim Version As Version = GetType(Materials_Class).Assembly.GetName.Version
                Materials.HardDongle(Args(1), Args(2), Version.Major, Version.Minor, Version.Revision)
                If Args.Length > 4 Then
                    ' The file goes to the plug-in as the project's saved parameters: most plug-ins
                    ' read one file but cannot be moved to another (Initialize(Name, File)).
                    Materials.InitializeParameters(Args(4), Args(3) & vbTab & Args(4))
                ElseIf Args.Length > 3 Then
                    Materials.Initialize(Args(3), "")
                Else
                    Materials.Initialize()
                End If
                Materials.Open()
                Materials.ShowDialog()
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                MsgBox(ex.Message, MsgBoxStyle.Critical)
                Return 1
            End Try
        End Using
        Return 0
    End Function

    Private Function Sale(ByVal Args As String()) As Integer
        Application.EnableVisualStyles()
        Using Materials As New Materials_Class, SaleEstimates As New ObvaNex.SaleEstimates.SaleEstimates_Class
            Try
                Dim Version As Version = GetType(Materials_Class).Assembly.GetName.Version
                Materials.HardDongle(Args(1), Args(2), Version.Major, Version.Minor, Version.Revision)
                If Args.Length > 4 Then
                    Materials.Initialize(Args(4), If(Args.Length > 5, Args(5), ""))
                Else
                    Materials.Initialize()
                End If
                Materials.Open()
                SaleEstimates.SetMaterialsLibrary(Materials)
                Version = GetType(ObvaNex.SaleEstimates.SaleEstimates_Class).Assembly.GetName.Version
                SaleEstimates.HardDongle(Args(1), Args(2), Version.Major, Version.Minor, Version.Revision)
                SaleEstimates.Initialize(Args(3))
                SaleEstimates.Open(False)
                SaleEstimates.ShowDialog()
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                MsgBox(ex.Message, MsgBoxStyle.Critical)
                Return 1
            End Try
        End Using
        Return 0
    End Function

End Module
