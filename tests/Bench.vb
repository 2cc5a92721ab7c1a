' Message boxes are closed from a Windows Forms timer on the thread that runs the job, so the
' tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The wiring a host program builds: the device stand-in behind the SPI link, the register layer
''' over it, the board objects and an empty register map and command list to fill.
''' </summary>
Public Class Bench
    Public ReadOnly Link As New Spi
    Public ReadOnly Dut As ADuCInterface
    Public ReadOnly BFspi As New iSensorSpi
    Public ReadOnly Sdp As New AdisBase
    Public ReadOnly Reg As New RegMapCollection
    Public ReadOnly Commands As New CommandCollection

    Public Sub New()
        Dut = New ADuCInterface(New adisRegInterface(Link, Nothing))
    End Sub

    ''' <summary>Adds a two-byte register.</summary>
    Public Function AddReg(label As String, address As UInteger, Optional page As UInteger = 0) As RegClass
        Dim r As New RegClass With {.Label = label, .Address = address, .Page = page}
        Reg.Add(r)
        Return r
    End Function

    ''' <summary>Adds two-byte registers at even addresses from first on.</summary>
    Public Sub AddRegs(first As UInteger, ParamArray labels() As String)
        For Each label In labels
            AddReg(label, first)
            first += 2UI
        Next
    End Sub

    Public Sub AddCommand(name As String, regLabel As String, mask As UInteger, value As UInteger)
        Commands.Add(name, New CommandClass With {.RegLabel = regLabel, .Mask = mask, .Value = value})
    End Sub

    ''' <summary>The device's word for the register labelled label.</summary>
    Public Property Word(label As String) As UShort
        Get
            Return Link.Word(Reg(label).Address)
        End Get
        Set(value As UShort)
            Link.Word(Reg(label).Address) = value
        End Set
    End Property

    ''' <summary>
    ''' Runs job and returns the text of every message box (closed as it comes) and message form
    ''' that showed meanwhile, in order.
    ''' </summary>
    Public Shared Function Dialogs(job As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form).ToList()
                    If TypeOf f Is FormMessage Then
                        If seen.Count = 0 OrElse seen.Last() <> f.Controls(0).Text Then seen.Add(f.Controls(0).Text)
                    Else
                        seen.Add(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                        f.Close()
                    End If
                Next
            End Sub
        timer.Start()
        Try
            job()
        Finally
            timer.Dispose()
        End Try
        Return seen
    End Function

    Public Shared Function Elapsed(job As Action) As Double
        Dim watch = Diagnostics.Stopwatch.StartNew()
        job()
        Return watch.Elapsed.TotalMilliseconds
    End Function
End Class
