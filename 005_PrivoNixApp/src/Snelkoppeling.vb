' Creates and reads desktop .lnk shortcuts through the WScript.Shell COM object, reached by late
' binding through reflection. Both functions follow the same order: resolve the ProgID, create the
' shell, call CreateShortcut on a path, then read or set properties. Both COM objects are released
' in nested Finally blocks, link first and then shell. Any failure is caught and turned into empty
' strings.
Imports System.IO

''' <summary>
''' Snelkoppelingen (.lnk) op het bureaublad maken en uitlezen.
''' </summary>
Public Module Snelkoppeling

    ''' <summary>Doel- en argumenten-pad van een .lnk-snelkoppeling.</summary>
    Public Function Lees(pad As String) As (Doel As String, Argumenten As String)
        Try
            ' An unregistered ProgID gives the same ("", "") result as an exception.
            Dim typeShell = Type.GetTypeFromProgID("WScript.Shell")
            If typeShell Is Nothing Then Return ("", "")
            Dim shell = Activator.CreateInstance(typeShell)
            Try
                ' CreateShortcut on an existing file loads its settings; nothing is saved here, so
                ' reading leaves the .lnk unchanged.
                Dim link = typeShell.InvokeMember("CreateShortcut",
                                                  Reflection.BindingFlags.InvokeMethod,
                                                  Nothing, shell, New Object() {pad})
                Try
                    Dim t = link.GetType()
                    Return (CStr(t.InvokeMember("TargetPath",
                                               Reflection.BindingFlags.GetProperty, Nothing, link, Nothing)),
                            CStr(t.InvokeMember("Arguments",
                                               Reflection.BindingFlags.GetProperty, Nothing, link, Nothing)))
                Finally
                    Runtime.InteropServices.Marshal.FinalReleaseComObject(link)
                End Try
            Finally
                Runtime.InteropServices.Marshal.FinalReleaseComObject(shell)
            End Try
        Catch
            Return ("", "")
        End Try
    End Function

    ''' <summary>
    ''' Maakt een bureaublad-snelkoppeling (.lnk) via WScript.Shell.
    ''' Retourneert het pad, of "" bij een fout.
    ''' </summary>
    Public Function OpBureaublad(naam As String, argumenten As String,
                                 uitleg As String, Optional icoon As String = "") As String
        Try
            ' The shortcut always targets the running executable, so only the arguments tell
            ' shortcuts apart.
            Dim doel As String = Environment.ProcessPath
            If String.IsNullOrEmpty(doel) Then Return ""

            ' Each character that is invalid in a file name becomes "-", and trimming happens
            ' after that replacement; for example "Rapport: Q1/Q2" gives "Rapport- Q1-Q2.lnk".
            Dim netteNaam = New String(naam.Select(Function(c) If(Path.GetInvalidFileNameChars.Contains(c), "-"c, c)).ToArray()).Trim()
            Dim pad = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                   netteNaam & ".lnk")

            Dim typeShell = Type.GetTypeFromProgID("WScript.Shell")
            If typeShell Is Nothing Then Return ""
            Dim shell = Activator.CreateInstance(typeShell)
            Try
                Dim link = typeShell.InvokeMember("CreateShortcut",
                                                  Reflection.BindingFlags.InvokeMethod,
                                                  Nothing, shell, New Object() {pad})
                Try
                    Dim t = link.GetType()
                    ' Sets one property by name through late binding, with link as the target; the
                    ' calls below all go through it.
                    Dim zet = Sub(eigenschap As String, waarde As Object)
                                  t.InvokeMember(eigenschap, Reflection.BindingFlags.SetProperty,
                                               Nothing, link, New Object() {waarde})
                              End Sub
                    zet("TargetPath", doel)
                    zet("Arguments", If(argumenten, ""))
                    zet("WorkingDirectory", Path.GetDirectoryName(doel))
                    zet("Description", If(uitleg, ""))
                    ' The icon is index 0 of the given file when it exists, otherwise index 0 of
                    ' the executable.
                    zet("IconLocation", If(Not String.IsNullOrEmpty(icoon) AndAlso File.Exists(icoon),
                                           icoon & ",0", doel & ",0"))
                    t.InvokeMember("Save", Reflection.BindingFlags.InvokeMethod, Nothing, link, Nothing)
                Finally
                    Runtime.InteropServices.Marshal.FinalReleaseComObject(link)
                End Try
            Finally
                Runtime.InteropServices.Marshal.FinalReleaseComObject(shell)
            End Try
            ' Success is judged by the .lnk existing after Save, not by a return value from Save.
            Return If(File.Exists(pad), pad, "")
        Catch
            Return ""
        End Try
    End Function
End Module
