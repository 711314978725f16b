' Polls a contactless reader through SPROX on a form timer and shows the card currently in its
' field. Each tick of tmrWork either opens the reader or runs Polling, which turns RF on, calls
' FindCard, turns RF off and sets the LEDs and field visibility. FindCard identifies the card
' family and passes A and B cards to Lookup14443A or Lookup14443B for their details. LastTagFound
' and LastTagType are shared by all of these, and any unexpected result code sets ReaderError so
' that the tick closes the reader and a later tick reopens it.
Option Explicit

Imports SpringProxAPI


Partial Public Class ShowUidMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Becomes True only after ReaderOpen returns 0, and goes back to False when a tick ends with
    ''' ReaderError set.
    ''' </summary>
    Dim ReaderActive As Boolean
    Dim ReaderError As Boolean
    ''' <summary>
    ''' Hex key of the card on display. The screen is rewritten only when a new key differs from it,
    ''' and an empty string means no card, which also selects the 100 ms interval.
    ''' </summary>
    Dim LastTagFound As String
    ''' <summary>
    ''' Holds "A", "B", "X" or empty. Only "A" and "B" make Polling show the info and ATS fields.
    ''' </summary>
    Dim LastTagType As String

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        ' Starting inactive makes the first tick open the reader rather than poll it.
        ReaderActive = False
    End Sub

    <STAThread()> Public Shared Sub Main()
        Application.Run(New ShowUidMain)
    End Sub

    Public Sub Lookup14443A()
        Dim Result As Int16
        Dim Cid As Byte
        Dim AtsLen As Byte
        Dim Len As Int32
        Dim ListSize As Byte
        Dim AtqA(2) As Byte
        Dim Sak(1) As Byte
        Dim RespBuf(12) As Byte
        Dim AtsBytes(32) As Byte
        Dim Tmp As String

        ' ListSize and AtsLen go in as buffer capacities and come back as the actual lengths. A
        ' 4-byte UID returned in ListSize gives an 8-character key.
        ListSize = 12
        AtsLen = 32
        Result = SPROX.TclA_ActivateAny(AtqA, RespBuf, ListSize, Sak)

        ' Both 0 and -131 count as a card being present, but only 0 leads to an ATS request. -1
        ' means no card and clears the state, and any other code flags ReaderError.
        If ((Result = -131) Or (Result = 0)) Then

            Tmp = ""
            For Len = 0 To ListSize - 1
                Tmp = Tmp & String.Format("{0:X02}", RespBuf(Len))
            Next Len

            If (Tmp <> LastTagFound) Then
                LastTagType = "A"
                LastTagFound = Tmp
                eStatus.Text = "ISO/IEC 14443-A card found"
                lbSnr.Text = "UID"
                eSnr.Text = Tmp
                lbInfo.Text = "ATQa and SAK"
                ' AtqA(1) is printed before AtqA(0), so bytes 44 and 00 show as ATQ=0044.
                eInfo.Text = String.Format("ATQ={0:X02}{1:X02} SAK={2:X02}", AtqA(1), AtqA(0), Sak(0))
                If (Result = 0) Then
                    ' Cid is never assigned, so it is passed with its default value of 0.
                    Result = SPROX.TclA_GetAts(Cid, AtsBytes, AtsLen)
                    ' A failing ATS request empties the ATS field and does not set ReaderError.
                    If (Result = 0) Then
                        Tmp = ""
                        For Len = 0 To AtsLen - 1
                            Tmp = Tmp & String.Format("{0:X02}", AtsBytes(Len))
                        Next Len
                        lbAts.Text = "ATS"
                        eAts.Text = Tmp
                    Else
                        lbAts.Text = "ATS"
                        eAts.Text = ""
                    End If
                Else
                    lbAts.Text = "Not T=CL"
                    eAts.Text = ""
                End If
            End If

        ElseIf (Result = -1) Then
            LastTagFound = ""
            LastTagType = ""
        Else
            ReaderError = True
        End If
    End Sub

    Public Sub Lookup14443B()

        Dim Result As Int16
        Dim Slot As Byte
        Dim SbWakeUpState As Byte
        Dim AtsLen As Byte
        Dim Len As Int32
        Dim Atqb(11) As Byte
        Dim AtsBytes(32) As Byte
        Dim Tmp As String

        Slot = 0
        SbWakeUpState = 0
        AtsLen = 32
        ' Slot and SbWakeUpState stay 0 for every call.
        Result = SPROX.TclB_ActivateAny(Slot, Atqb)

        If ((Result = -131) Or (Result = 0)) Then

            Tmp = ""
            ' The key for a B card is built from Atqb(0) to Atqb(4).
            For Len = 0 To 4
                Tmp = Tmp & String.Format("{0:X02}", Atqb(Len))
            Next Len
            If (Tmp <> LastTagFound) Then
                LastTagType = "B"
                LastTagFound = Tmp
                eStatus.Text = "ISO/IEC 14443-B card found"
                lbSnr.Text = "PUPI"
                eSnr.Text = Tmp
                ' Tmp grows from the 10-digit PUPI to all 12 ATQB bytes (24 hex digits) only after
                ' the key has been stored.
                For Len = 5 To 11
                    Tmp = Tmp & String.Format("{0:X02}", Atqb(Len))
                Next Len
                lbInfo.Text = "Full ATQb"
                eInfo.Text = Tmp
                If (Result = 0) Then
                    ' The Attrib answer fills the ATS field, and AtsLen follows the same
                    ' capacity-in, length-out rule as in the A lookup.
                    Result = SPROX.TclB_Attrib(Atqb, SbWakeUpState, AtsBytes, AtsLen)
                    If (Result = 0) Then
                        Tmp = ""
                        For Len = 0 To AtsLen - 1
                            Tmp = Tmp & String.Format("{0:X02}", AtsBytes(Len))
                        Next Len
                        lbAts.Text = "ATS"
                        eAts.Text = Tmp
                    Else
                        lbAts.Text = "ATS"
                        eAts.Text = ""
                    End If
                Else
                    lbAts.Text = "Not T=CL"
                    eAts.Text = ""
                End If
            End If

        ElseIf (Result = -1) Then
            LastTagFound = ""
            LastTagType = ""
        Else
            ReaderError = True
        End If
    End Sub

    Public Sub FindCard()

        Dim Result As Int16
        Dim Len As Int32
        Dim FindMode As UInt16
        Dim TagType As UInt16
        Dim ListSize As Byte
        Dim TagFound(12) As Byte
        Dim Tmp As String

        ' The result is 65535, with all 16 mode bits set.
        FindMode = 255 + (255 * 256)
        ListSize = 12
        Result = SPROX.Find(FindMode, TagType, TagFound, ListSize)

        If (Result = 0) Then

            ' This runs before the key comparison, so the buzzer sounds on every successful poll,
            ' even while the same card stays on the reader.
            SPROX.ControlBuzzer(100)

            Tmp = ""
            For Len = 0 To ListSize - 1
                Tmp = Tmp & String.Format("{0:X02}", TagFound(Len))
            Next Len
            If (Tmp <> LastTagFound) Then
                LastTagType = "X"
                ' An unmatched TagType leaves the status and label text as they were, and the type
                ' stays "X".
                If (TagType = 1) Then
                    eStatus.Text = "ISO/IEC 14443-A card found"
                    lbSnr.Text = "UID"
                    LastTagType = "A"
                ElseIf (TagType = 2) Then
                    eStatus.Text = "ISO/IEC 14443-B card found"
                    lbSnr.Text = "PUPI"
                    LastTagType = "B"
                ElseIf (TagType = 128) Then
                    eStatus.Text = "Calypso card found (Innovatron)"
                    lbSnr.Text = "SNR"
                ElseIf (TagType = 4) Then
                    eStatus.Text = "ISO/IEC 15693 card found"
                    lbSnr.Text = "UID"
                ElseIf (TagType = 8) Then
                    eStatus.Text = "NXP ICODE-1 card found"
                    lbSnr.Text = "SNR"
                ElseIf (TagType = 64) Then
                    eStatus.Text = "ASK CTS256B/CTS512B card found"
                    lbSnr.Text = "SNR"
                ElseIf (TagType = 32) Then
                    eStatus.Text = "S.T. MicroElectronics card found"
                    lbSnr.Text = "UID"
                ElseIf (TagType = 16) Then
                    eStatus.Text = "Inside Contactless card found"
                    lbSnr.Text = "SNR"
                End If
                ' The lookups activate the card again and store their own key. A B card stores
                ' only its 5 PUPI bytes, so this comparison against the full Find list can differ
                ' on every poll, and the lookup's own check then keeps the display unchanged.
                If (LastTagType = "A") Then
                    Lookup14443A()
                ElseIf (LastTagType = "B") Then
                    Lookup14443B()
                Else
                    LastTagFound = Tmp
                    eSnr.Text = Tmp
                End If
            End If

        ElseIf (Result = -1) Then
            LastTagFound = ""
            LastTagType = ""
        Else
            ReaderError = True
        End If
    End Sub

    Public Sub Polling()

        ' RF is on only while FindCard runs. The first LED call lights only when a card was
        ' already known.
        SPROX.ControlRF(1)
        If (Not LastTagFound = "") Then
            SPROX.ControlLed(1, 0)
        End If

        'Find card
        FindCard()

        SPROX.ControlRF(0)

        ' The LED and field visibility follow the state left by FindCard, which has just updated
        ' LastTagFound.
        If (LastTagFound = "") Then
            SPROX.ControlLed(0, 0)
            lbSnr.Visible = False
            eSnr.Visible = False
            lbInfo.Visible = False
            eInfo.Visible = False
            lbAts.Visible = False
            eAts.Visible = False
            eStatus.Text = "No card on the reader"
        Else
            SPROX.ControlLed(0, 1)
            lbSnr.Visible = True
            eSnr.Visible = True
            If ((LastTagType = "A") Or (LastTagType = "B")) Then
                lbInfo.Visible = True
                eInfo.Visible = True
                lbAts.Visible = True
                eAts.Visible = True
            Else
                lbInfo.Visible = False
                eInfo.Visible = False
                lbAts.Visible = False
                eAts.Visible = False
            End If
        End If
    End Sub

    Private Sub tmrWork_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrWork.Tick
        Dim ReaderResult As Int16

        ' Disabling the timer stops a new tick from starting while the reader calls of this one
        ' are still running.
        tmrWork.Enabled = False
        ReaderError = False

        If (Not ReaderActive) Then
            ' A nonzero result leaves ReaderActive False, so the next tick tries to open the
            ' reader again.
            ReaderResult = SPROX.ReaderOpen("")
            If (ReaderResult = 0) Then
                ReaderActive = True
            End If
        Else
            Polling()
        End If

        ' Closing here, with ReaderActive cleared, makes the next tick reopen the reader.
        If ReaderError Then
            ReaderActive = False
            SPROX.ReaderClose()
        End If

        ' The reader is polled every 100 ms while no card is known and every 1000 ms while one is
        ' shown.
        If (LastTagFound = "") Then
            tmrWork.Interval = 100
        Else
            tmrWork.Interval = 1000
        End If
        tmrWork.Enabled = True

    End Sub

End Class
