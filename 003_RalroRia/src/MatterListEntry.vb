' Holds one matter row for the matter search screens, plus shared helpers that turn stored file
' colours into System.Drawing colours. MatterUniqueID and Closed each query the database on first
' read and cache the answer in a private field. GetColour converts a colour name or RGB integer
' and memoises the result by name plus number. GetColourForBlackTextBackground lightens that
' colour for use behind black text, and GetColourCode formats a colour as a hex string.
Imports System.IO
Imports System.Drawing
Imports EvlavelData


Public Class MatterListEntry

#Region "Matter Search Public Properties to support Work Form Style Matter Search User Control"
  Public Property Matter As String

  Public Property Time As String

  Public Property ClientCode As String

  Public Property Name As String

  Public Property Address As String

  Public Property Email As String

  Public Property Description As String

  Public Property FE As String

  Public Property Team As String

  Public Property Dept As String

  Public Property User1 As String

  Public Property OldRef As String

  Public Property User2 As String

  Public Property User3 As String

  Public Property FEDescription As String

  Public Property TeamDescription As String

  Public Property DeptDescription As String

  Public Property WorkType As String

  Public Property FileColourName As String

  Public Property FileColourInt As Integer

  Public Property FileColourCode As String 'already existed done properly if we were not using RENTARA file component


  ''' <summary>
  ''' -1 means not yet found. A failed lookup leaves it at -1, so -1 is returned and the query runs
  ''' again on the next read.
  ''' </summary>
  Private mnMatterUniqueID As Integer = -1
  ReadOnly Property MatterUniqueID As Integer
    Get
      If mnMatterUniqueID >= 0 Then Return mnMatterUniqueID

      Dim data As KHData = Nothing
      Dim rs As DataSet = Nothing
      Try
        data = New KHData
        ' Single quotes in the code are doubled so the value stays inside the SQL literal; for
        ' example, AB'1 becomes 'AB''1'.
        Dim sSQL As String = "select [uniqueid] from [dbo].[matters] where [code] = '" & Me.Matter.Replace("'", "''") & "'"
        rs = data.FillDataSetFromStatementWithoutTransaction(sSQL)
        ' A missing row throws, and the empty Catch turns that into the -1 result.
        mnMatterUniqueID = CInt(rs.Tables(0).Rows(0).Item("uniqueid"))
      Catch : Finally
        If rs IsNot Nothing Then
          Try
            rs.Dispose()
          Catch : End Try

          rs = Nothing
        End If
        If data IsNot Nothing Then
          Try
            data.Dispose()
          Catch : End Try

          data = Nothing
        End If
      End Try

      Return mnMatterUniqueID

    End Get
  End Property

  ''' <summary>
  ''' Tri-state: -1 means not looked up, 1 means open, 2 means closed.
  ''' </summary>
  Private mnMatterIsClosed As Integer = -1
  ReadOnly Property Closed As Boolean
    Get
      If mnMatterIsClosed < 0 Then
        ' This is set to 1 before querying, so a failed or empty lookup is cached as open and
        ' never retried.
        mnMatterIsClosed = 1
        Dim data As KHData = Nothing
        Dim rs As DataSet = Nothing
        Try
          data = New KHData
          Dim sSQL As String = "select [Closed] from [dbo].[SearchMatters] where [code] = '" & Me.Matter.Replace("'", "''") & "'"
          rs = data.FillDataSetFromStatementWithoutTransaction(sSQL)
          If CBool(rs.Tables(0).Rows(0).Item("Closed")) Then
            mnMatterIsClosed = 2
          End If
        Catch : Finally
          If rs IsNot Nothing Then
            Try
              rs.Dispose()
            Catch : End Try

            rs = Nothing
          End If
          If data IsNot Nothing Then
            Try
              data.Dispose()
            Catch : End Try

            data = Nothing
          End If
        End Try
      End If

      If mnMatterIsClosed = 2 Then Return True
      Return False

    End Get
  End Property


  ''' <summary>
  ''' These shared caches are keyed by the name joined to the number, so "Red" and -1 give "Red-1".
  ''' They last for the process and are shared by every instance.
  ''' </summary>
  Private Shared mcolFileColours As New Dictionary(Of String, System.Drawing.Color)
  Private Shared mcolBackgroundColours As New Dictionary(Of String, System.Drawing.Color)

  Public Shared Function GetColour(ByVal sName As String, ByVal iRGB As Integer) As System.Drawing.Color
    Dim sKey As String = sName & iRGB.ToString
    If mcolFileColours.ContainsKey(sKey) Then
      Return mcolFileColours(sKey)
    End If
    Try
      Dim colour As Color
      ' Negative numbers try the name first, and a name that resolves to a non-zero ARGB value is
      ' returned. Otherwise -1 means Transparent, and other negative numbers fall through to the
      ' RGB path.
      If iRGB < 0 Then
        colour = Color.FromName(sName)
        If colour.ToArgb <> 0 Then
          If Not mcolFileColours.ContainsKey(sKey) Then
            Try
              mcolFileColours.Add(sKey, colour)
            Catch : End Try
          End If
          Return colour
        End If
        If sName.ToLower = "black" Then
          If Not mcolFileColours.ContainsKey(sKey) Then
            Try
              mcolFileColours.Add(sKey, colour)
            Catch : End Try

          End If
          Return colour
        End If
        If iRGB = -1 Then
          colour = Color.Transparent
          If Not mcolFileColours.ContainsKey(sKey) Then
            Try
              mcolFileColours.Add(sKey, colour)
            Catch : End Try

          End If
          Return colour
        End If
      End If
      If Not iRGB = 0 Then
        ' Alpha is forced to opaque, so 255 gives ARGB FF0000FF (blue). Zero maps to Transparent
        ' below.
        colour = Color.FromArgb(iRGB Or &HFF000000)
        If Not mcolFileColours.ContainsKey(sKey) Then
          Try
            mcolFileColours.Add(sKey, colour)
          Catch : End Try

        End If
      Else
        colour = Color.Transparent
        If Not mcolFileColours.ContainsKey(sKey) Then
          Try
            mcolFileColours.Add(sKey, colour)
          Catch : End Try
        End If
      End If
      Return colour
    Catch
      Dim colour As Color = Color.Transparent

      Try
        If Not mcolFileColours.ContainsKey(sKey) Then
          Try
            mcolFileColours.Add(sKey, colour)
          Catch : End Try

        End If
      Catch : End Try
      Return colour
    End Try
  End Function

  Public Shared Function GetColourForBlackTextBackground(ByVal sName As String, ByVal iRGB As Integer) As System.Drawing.Color
    Dim sKey As String = sName & iRGB.ToString
    If mcolBackgroundColours.ContainsKey(sKey) Then
      Return mcolBackgroundColours(sKey)
    End If

    Dim colour As Color = GetColour(sName, iRGB)
    ' Transparent is returned without lightening. The Name test matches only the named colour,
    ' because colours built by FromArgb carry a hex name.
    If colour.Name = "Transparent" Then
      mcolBackgroundColours.Add(sKey, colour)
      Return colour
    End If
    Dim brightness As Single = colour.GetBrightness
    ' Each pass lightens by 0.2 with ControlPaint.Light until HSL brightness reaches 0.8. A colour
    ' already at 0.8 or above comes back unchanged.
    Do While brightness < 0.8

      colour = System.Windows.Forms.ControlPaint.Light(colour, 0.2)
      brightness = colour.GetBrightness
    Loop
    mcolBackgroundColours.Add(sKey, colour)
    Return colour
  End Function

  Public Shared Function GetColourCode(ByVal oColor As Color) As String
    If oColor.Name = "Transparent" Then
      Return oColor.Name
    End If
    ' Alpha is always written as FF, so R=255, G=0, B=0 gives "#FFFF0000". Transparent yields the
    ' word "Transparent" instead.
    Return String.Format("#FF{0:X2}{1:X2}{2:X2}", oColor.R, oColor.G, oColor.B)
  End Function

#End Region

End Class
