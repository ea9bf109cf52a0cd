''' <summary>
''' Keeps an A and a B value that the caller changes one at a time. SelectAB picks which value, or
''' neither, receives later Increment and Decrement amounts, which arrive as text. Preset overwrites
''' both values, and GetAB reports them as "0.0"-formatted text or through reference arguments.
''' </summary>
Class ABcounter
    Dim m_A As Double
    Dim m_B As Double
    Dim bASelected As Boolean = True    'A or B selected = T or F
    Dim iCurJoint As Integer = 0        'A=1, B=2 Neither=0

    Private Sub updateAB(s As String)
        Dim d As Double
        ' If Double.Parse rejects the text, or neither value is selected, the totals stay
        ' unchanged.
        Try
            d = Double.Parse(s)
            If (iCurJoint = 1) Then
                m_A = m_A + d
            ElseIf (iCurJoint = 2) Then
                m_B = m_B + d
            End If
        Catch
        End Try
    End Sub

    Public Sub SelectAB(s As String)
        If (s = "A") Then
            iCurJoint = 1
        ElseIf (s = "B") Then
            iCurJoint = 2
        ElseIf (s = "N") Then
            iCurJoint = 0
        End If
    End Sub


    Public Function GetSelectedAB() As Integer
        Return iCurJoint
    End Function


    Public Sub Increment(s As String)
        updateAB(s)
    End Sub

    Public Sub Decrement(s As String)
        ' A leading minus is prepended, so "2.5" subtracts 2.5.
        updateAB("-" + s)
    End Sub


    Public Sub Preset(a As Double, b As Double)
        m_A = a
        m_B = b
    End Sub

    Public Function GetAB() As String
        Dim s As String

        s = Format(m_A, "0.0")
        s = s + " " + Format(m_B, "0.0")

        Return s
    End Function

    Public Sub GetAB(ByRef a As Double, ByRef b As Double)
        a = m_A
        b = m_B
    End Sub

End Class
