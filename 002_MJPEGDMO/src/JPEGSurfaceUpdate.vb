Imports System.Drawing

Partial Class JPEGSurface
	Private Sub _Update(ByVal m As IntelMediaUnmanaged.mfxFrameSurface1)
		m_Size = New Size(m.Info.Width, m.Info.Height)
		m_Format = CInt(m.Info.FourCC)
		m_Data = m.Data.Y
		m_Pitch = m.Data.Pitch
		m_Timestamp = m.Data.TimeStamp
		' The source is the crop window while the destination is the full Width by Height frame,
		' so drawing stretches the crop to the whole frame.
		m_SourceRectangle = New Rectangle(m.Info.CropX, m.Info.CropY, m.Info.CropW, m.Info.CropH)
		m_DestinationRectangle = New Rectangle(0, 0, m.Info.Width, m.Info.Height)
	End Sub
End Class
