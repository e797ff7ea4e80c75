' Declares a Windows Forms window's controls, a serial port and the state fields used to talk to
' an attached device, together with its construction and disposal. The constructor builds the
' controls through InitializeComponent, and Dispose releases the component container before the
' base form's own cleanup.
Option Explicit On
Imports System
Imports System.IO.Ports
Imports System.Threading
Imports System.Runtime.CompilerServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class mainSUR
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SRdownloadStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PIMINLabel As System.Windows.Forms.Label
    Friend WithEvents PIMAXLabel As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents gtLabel As System.Windows.Forms.Label

    ''' <summary>
    ''' WithEvents lets handler methods bind to the port's events; the port is created with
    ''' SerialPort's default settings and stays closed until it is opened.
    ''' </summary>
    Private WithEvents serialPort As New SerialPort

    Dim port_list() As Byte
    Dim instring As String
    Dim firsttworecords As Short
    Dim SURid As String
    Dim SURstatus As String
    Dim DebugOff As String = ""

    Dim ESCdelay As Short = 900
    Dim ChrDelay As Short = 200

    Dim SURversion As Short
    ''' <summary>
    ''' Array bounds in Visual Basic are inclusive, so Freq, Gain and lTime each hold six entries,
    ''' indices 0 through 5.
    ''' </summary>
    Dim Freq(5) As Short
    Dim Gain(5) As Short
    Dim lTime(5) As Short
    Dim SURchannels As Short
    Dim SURpimin As Short
    Dim SURpimax As Short
    Dim SURflags As Short
    Dim SURfilter As Short

    Dim comsel As Short = -1

    Dim EE_PIMIN As Byte = &H1B
    Dim EE_PIMAX As Byte = &H1C
    Dim EE_FLAGS As Byte = &H1A
    Dim EE_CHANNELS As Byte = &H18

    ''' <summary>
    ''' With the inclusive bound, this holds 4001 characters.
    ''' </summary>
    Dim readbuffer(4000) As Char
    Dim tick2 As Integer = 0
    Dim rcount As Integer
    Dim inbyte As Byte
    ''' <summary>
    ''' Holds 257 entries, indices 0 through 256.
    ''' </summary>
    Dim EEimage(256) As Short
    Dim PCdatetime As Date
    Dim oldEEmap As Boolean = True
    Dim isMiniSUR As Boolean = False

    Public StudyPath As String

    Public Const XON As Byte = &H11
    Public Const XOFF As Byte = &H13
    Public Const XACK As Byte = &H6

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form's Dispose run even if releasing the components
        ' throws.
        Try
            ' Components are released only on an explicit dispose, when disposing is True, and
            ' only if the container was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
