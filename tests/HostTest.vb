' Each test gets a new game folder as the current directory and loads the plug-in into the
' console host the way the host itself does; the host's printed output is read back.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class HostTest
    Implements IDisposable

    Private ReadOnly originalOut As TextWriter = Console.Out
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "garmemex-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly output As New OutputLog()
    Private loaded As Boolean

    Protected Sub New()
        Directory.CreateDirectory(folder)
        Directory.SetCurrentDirectory(folder)
        Console.SetOut(output)
    End Sub

    ''' <summary>Writes settings.ini when lines are given, then loads the plug-in.</summary>
    Protected Sub Start(ParamArray settings As String())
        If settings.Length > 0 Then
            Directory.CreateDirectory(Main.BaseFolder)
            File.WriteAllLines(Main.SettingsFile, settings)
        End If
        Host.Load(GetType(Main).Assembly)
        loaded = True
    End Sub

    ''' <summary>Every ped but the player.</summary>
    Protected Shared Function Others() As Rage.Ped()
        Return Rage.World.GetAllPeds().Where(Function(p) Not p.IsPlayer).ToArray()
    End Function

    Protected Sub Run(ParamArray commands As String())
        For Each line In commands
            Host.Execute(line)
        Next
    End Sub

    Protected Function Lines() As String()
        Return output.Lines()
    End Function

    ''' <summary>Waits until a printed line holds the text, and fails with the output if none does.</summary>
    Protected Function Expect(text As String, Optional seconds As Double = 10) As String
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do
            Dim found = Lines().FirstOrDefault(Function(l) l.Contains(text))
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(50)
        Loop While DateTime.Now < until
        Assert.Fail("No line with '" & text & "' in:" & vbLf & String.Join(vbLf, Lines()))
        Return Nothing
    End Function

    Protected Sub ExpectNone(text As String)
        Assert.DoesNotContain(Lines(), Function(l) l.Contains(text))
    End Sub

    ''' <summary>Starts a callout after duty on and answers it; returns the offer line.</summary>
    Protected Function Offer(name As String, answer As String) As String
        Run("duty on", "callout " & name)
        Dim offered = Expect("[callout] offered", 1)
        Run(answer)
        Return offered
    End Function

    ''' <summary>The scenario is random: offers again until the wanted one comes, then accepts it.</summary>
    Protected Sub OfferParking(mass As Boolean)
        Run("duty on")
        For attempt = 1 To 40
            Run("callout IllegalParking")
            If Lines().Last(Function(l) l.Contains("[callout] offered")).Contains("(910.04, 3.01, 78.76)") = mass Then
                Run("accept")
                Return
            End If
            Run("decline")
        Next
        Assert.Fail("scenario never offered")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If loaded Then Host.Unload()
        Console.SetOut(originalOut)
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(folder, True)
    End Sub

    Private Class OutputLog
        Inherits TextWriter

        Private ReadOnly done As New List(Of String)
        Private ReadOnly current As New Text.StringBuilder()

        Public Overrides ReadOnly Property Encoding As Text.Encoding = Text.Encoding.UTF8

        Public Overrides Sub Write(value As Char)
            SyncLock done
                If value = vbLf Then
                    done.Add(current.ToString())
                    current.Clear()
                ElseIf value <> vbCr Then
                    current.Append(value)
                End If
            End SyncLock
        End Sub

        Public Function Lines() As String()
            SyncLock done
                Return done.ToArray()
            End SyncLock
        End Function
    End Class
End Class
