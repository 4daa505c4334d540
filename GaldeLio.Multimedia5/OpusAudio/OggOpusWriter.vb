Imports System.IO

Namespace OpusAudio

  ''' <summary>
  ''' Writes an Ogg Opus file (RFC 7845): an OpusHead page, an OpusTags page, then the audio packets
  ''' gathered into pages of up to 50 packets, each page stamped with the granule position at its end.
  ''' </summary>
  Friend Class OggOpusWriter
    Implements IDisposable

    Private ReadOnly mStream As Stream
    Private ReadOnly mSerial As Integer
    Private mSequence As Integer
    Private ReadOnly mPackets As New List(Of Byte())
    Private mGranule As Long

    Private Shared ReadOnly CrcTable As UInteger() = MakeCrcTable()

    Public Sub New(path As String, channels As Integer, preSkip As Integer, inputRate As Integer)
      mStream = New FileStream(path, FileMode.Create, FileAccess.Write)
      mSerial = New Random().Next()
      Dim head As New MemoryStream
      Using w As New BinaryWriter(head, Text.Encoding.ASCII, True)
        w.Write("OpusHead".ToCharArray())
        w.Write(CByte(1))
        w.Write(CByte(channels))
        w.Write(CUShort(preSkip))
        w.Write(CUInt(inputRate))
        w.Write(CShort(0))
        w.Write(CByte(0))
      End Using
      WritePage({head.ToArray()}, 0, &H2)
      Dim vendor = Text.Encoding.UTF8.GetBytes("GaldeLio.Multimedia5")
      Dim tags As New MemoryStream
      Using w As New BinaryWriter(tags, Text.Encoding.ASCII, True)
        w.Write("OpusTags".ToCharArray())
        w.Write(vendor.Length)
        w.Write(vendor)
        w.Write(0)
      End Using
      WritePage({tags.ToArray()}, 0, 0)
    End Sub

    ''' <summary>Adds a packet; granule is the position (in 48 kHz frames, pre-skip included) where it ends.</summary>
    Public Sub WritePacket(packet As Byte(), granule As Long)
      ' A page holds at most 255 lacing values.
      If mPackets.Sum(Function(p) p.Length \ 255 + 1) + packet.Length \ 255 + 1 > 255 Then
        WritePage(mPackets, mGranule, 0)
        mPackets.Clear()
      End If
      mPackets.Add(packet)
      mGranule = granule
      If mPackets.Count = 50 Then
        WritePage(mPackets, mGranule, 0)
        mPackets.Clear()
      End If
    End Sub

    ''' <summary>Writes the last page, marked end of stream, with the final granule position.</summary>
    Public Sub Finish(finalGranule As Long)
      WritePage(mPackets, finalGranule, &H4)
      mPackets.Clear()
      Dispose()
    End Sub

    Private Sub WritePage(packets As IList(Of Byte()), granule As Long, flags As Byte)
      Dim lacing As New List(Of Byte)
      Dim body As New MemoryStream
      For Each p In packets
        Dim left = p.Length
        Do While left >= 255
          lacing.Add(255)
          left -= 255
        Loop
        lacing.Add(CByte(left))
        body.Write(p, 0, p.Length)
      Next
      Dim page As New MemoryStream
      Using w As New BinaryWriter(page, Text.Encoding.ASCII, True)
        w.Write("OggS".ToCharArray())
        w.Write(CByte(0))
        w.Write(flags)
        w.Write(granule)
        w.Write(mSerial)
        w.Write(mSequence)
        w.Write(0) ' checksum, set below
        w.Write(CByte(lacing.Count))
        w.Write(lacing.ToArray())
        w.Write(body.ToArray())
      End Using
      mSequence += 1
      Dim bytes = page.ToArray()
      BitConverter.GetBytes(Crc(bytes)).CopyTo(bytes, 22)
      mStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Function MakeCrcTable() As UInteger()
      Dim table(255) As UInteger
      For i = 0 To 255
        Dim r = CUInt(i) << 24
        For j = 0 To 7
          r = If((r And &H80000000UI) <> 0, (r << 1) Xor &H4C11DB7UI, r << 1)
        Next
        table(i) = r
      Next
      Return table
    End Function

    Private Shared Function Crc(bytes As Byte()) As UInteger
      Dim c As UInteger = 0
      For Each b In bytes
        c = (c << 8) Xor CrcTable(CInt(((c >> 24) Xor b) And &HFFUI))
      Next
      Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      mStream.Dispose()
    End Sub
  End Class
End Namespace
