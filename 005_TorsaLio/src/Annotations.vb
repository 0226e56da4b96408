Imports System.Drawing.Drawing2D

Module Annotations

#Region "**** Module constantes et énumérations internes"

    Friend Const GDPICTURE_ANNOTATION_VERSION As String = "1.03"
    Friend Const DROPSHADOW_PIXWIDTH As Integer = 6
    Friend Const DROPSHADOW_PIXMARGIN As Integer = 2
    Friend Enum AnnotScheme
        AnnotSchemeUndefined = -1
        AnnotScheme1_0 = 1
        AnnotScheme1_01 = 2
        AnnotScheme1_02 = 3
        AnnotScheme1_03 = 4
    End Enum
    Friend SCREEN_RESOLUTION As Integer = GetScreenResolution(1)
    Friend POINT_SIZE_INCH As Single = 1 / SCREEN_RESOLUTION

    Friend Const ANNOT_BASE As String = "<?xpacket begin='﻿' id='W5M0MpCehiHzreSzNTczkc9d'?>" & vbNewLine & _
                                        "<x:xmpmeta xmlns:x=""adobe:ns:meta/"">" & vbNewLine & _
                                        "   <rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" & vbNewLine & _
                                        "      <rdf:Description rdf:about="""" xmlns:xmp=""http://ns.adobe.com/xap/1.0/"">" & vbNewLine & _
                                        "         <xmp:CreatorTool>GdPicture Annotations Plug-in [VERSION]</xmp:CreatorTool>" & vbNewLine & _
                                        "         <xmp:CreateDate><![CDATA[AAAA-MM-DDTHH:MM:SS]]></xmp:CreateDate>" & vbNewLine & _
                                        "      </rdf:Description>" & vbNewLine & _
                                        "      <rdf:Description rdf:about=""GdPicture Annotations"" xmlns:xmp=""http://ns.adobe.com/xap/4.0/"">" & vbNewLine & _
                                        "         <Annotations>" & vbNewLine & _
                                        "            [ANNOTATIONS]         </Annotations>" & vbNewLine & _
                                        "      </rdf:Description>" & vbNewLine & _
                                        "   </rdf:RDF>" & vbNewLine & _
                                        "</x:xmpmeta>" & vbNewLine & _
                                        "<?xpacket end='r'?>"

    Friend Const PAGES_ANNOT_BASE_START As String = "<?xpacket begin='﻿' id='W5M0MpCehiHzreSzNTczkc9d'?>" & vbNewLine & _
                                                    "<x:xmpmeta xmlns:x=""adobe:ns:meta/"">" & vbNewLine & _
                                                    "   <rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">" & vbNewLine & _
                                                    "      <rdf:Description rdf:about="""" xmlns:xmp=""http://ns.adobe.com/xap/1.0/"">" & vbNewLine & _
                                                    "         <xmp:CreatorTool>GdPicture Annotations Plug-in [VERSION]</xmp:CreatorTool>" & vbNewLine & _
                                                    "         <xmp:CreateDate><![CDATA[AAAA-MM-DDTHH:MM:SS]]></xmp:CreateDate>" & vbNewLine & _
                                                    "      </rdf:Description>" & vbNewLine & _
                                                    "      <rdf:Description rdf:about=""GdPicture Annotations"" xmlns:xmp=""http://ns.adobe.com/xap/4.0/"">" & vbNewLine & _
                                                    "         <AnnotationPageArray>" & vbNewLine
    Friend Const PAGES_ANNOT_BASE_END As String = "         </AnnotationPageArray>" & vbNewLine & _
                                                    "      </rdf:Description>" & vbNewLine & _
                                                    "   </rdf:RDF>" & vbNewLine & _
                                                    "</x:xmpmeta>" & vbNewLine & _
                                                    "<?xpacket end='r'?>"

#End Region

#Region "**** Module function: CalculateNewPositon"

    '3X3 Matrix translation
    Friend Function TranslatePoint(ByVal Mat As System.Drawing.Drawing2D.Matrix, ByVal P As PointF) As PointF
        TranslatePoint.X = Mat.Elements(0) * P.X + _
                           Mat.Elements(2) * P.Y + _
                           Mat.Elements(4)
        TranslatePoint.Y = Mat.Elements(1) * P.X + _
                           Mat.Elements(3) * P.Y + _
                           Mat.Elements(5)
    End Function

    'Invert 3X3 Matrix 
    Friend Function InvertMatrix(ByVal Mat As System.Drawing.Drawing2D.Matrix) As System.Drawing.Drawing2D.Matrix
        Dim idet As Single
        Dim a1, b1, c1, d1 As Single
        idet = 1 / (Mat.Elements(0) * Mat.Elements(3) - Mat.Elements(1) * Mat.Elements(2))
        a1 = Mat.Elements(3) * idet
        b1 = -Mat.Elements(1) * idet
        c1 = -Mat.Elements(2) * idet
        d1 = Mat.Elements(0) * idet
        Dim e1, f1 As Single
        e1 = -Mat.Elements(4) * a1 - Mat.Elements(5) * c1
        f1 = -Mat.Elements(4) * b1 - Mat.Elements(5) * d1
        InvertMatrix = New System.Drawing.Drawing2D.Matrix(a1, b1, c1, d1, e1, f1)
    End Function

    'Translates a 3X3 Matrix
    Friend Function TranslateMatrix(ByVal Mat As Matrix, ByVal xMove As Single, ByVal yMove As Single) As System.Drawing.Drawing2D.Matrix
        Return New Matrix(Mat.Elements(0), _
                          Mat.Elements(1), _
                          Mat.Elements(2), _
                          Mat.Elements(3), _
                          xMove * Mat.Elements(0) + yMove * Mat.Elements(2) + Mat.Elements(4), _
                          xMove * Mat.Elements(1) + yMove * Mat.Elements(3) + Mat.Elements(5))
    End Function

    'Combine 2 3X3 Matrix by Multiplication
    Friend Function CombineMatrix(ByVal M1 As System.Drawing.Drawing2D.Matrix, ByVal M2 As System.Drawing.Drawing2D.Matrix) As System.Drawing.Drawing2D.Matrix
        Return New System.Drawing.Drawing2D.Matrix(M1.Elements(0) * M2.Elements(0) + M1.Elements(1) * M2.Elements(2), _
                                                   M1.Elements(0) * M2.Elements(1) + M1.Elements(1) * M2.Elements(3), _
                                                   M1.Elements(2) * M2.Elements(0) + M1.Elements(3) * M2.Elements(2), _
                                                   M1.Elements(2) * M2.Elements(1) + M1.Elements(3) * M2.Elements(3), _
                                                   M1.Elements(4) * M2.Elements(0) + M1.Elements(5) * M2.Elements(2) + M2.Elements(4), _
                                                   M1.Elements(4) * M2.Elements(1) + M1.Elements(5) * M2.Elements(3) + M2.Elements(5))
    End Function

    'Create a new rotation matrix from a given angle and point
    Friend Function NewRotationMatrix(ByVal Angle As Single, ByVal dx As Single, ByVal dy As Single) As Matrix
        Dim Radians As Double
        Radians = (Math.PI * Angle / 180)

        Return New Matrix(CSng(Math.Cos(Radians)), CSng(Math.Sin(Radians)), CSng(-Math.Sin(Radians)), CSng(Math.Cos(Radians)), dx, dy)
    End Function

    'Rotate from Point
    Friend Function RotateMatrixAt(ByVal Prepend As Boolean, ByVal Mat As System.Drawing.Drawing2D.Matrix, ByVal Angle As Single, ByVal dx As Single, ByVal dy As Single) As System.Drawing.Drawing2D.Matrix
        Dim TempMatrix As Matrix
        If Prepend = False Then
            TempMatrix = New Matrix(1, 0, 0, 1, -dx, -dy)
            Mat = CombineMatrix(Mat, TempMatrix)
            Mat = CombineMatrix(Mat, NewRotationMatrix(Angle, dx, dy))
        Else
            Dim RotationMatrix As Matrix
            RotationMatrix = Mat

            TempMatrix = New Matrix(1, 0, 0, 1, -dx, -dy)

            Mat = CombineMatrix(TempMatrix, NewRotationMatrix(Angle, dx, dy))
            Mat = CombineMatrix(Mat, RotationMatrix)
        End If
        Return Mat
    End Function

    'Retrieve the bounds of two rectangle
    Friend Function GetRectsBounds(ByVal R1 As System.Drawing.Rectangle, ByVal R2 As System.Drawing.Rectangle) As System.Drawing.Rectangle
        Dim x2, y2 As Integer
        x2 = Math.Max(R1.X + R1.Width, R2.X + R2.Width)
        y2 = Math.Max(R1.Y + R1.Height, R2.Y + R2.Height)
        GetRectsBounds.X = Math.Min(R1.X, R2.X)
        GetRectsBounds.Y = Math.Min(R1.Y, R2.Y)
        GetRectsBounds.Height = y2 - GetRectsBounds.Y
        GetRectsBounds.Width = x2 - GetRectsBounds.X
    End Function

    'Retrieve the line equation variable from 2 points
    Friend Sub GetLineEquation(ByVal P1 As System.Drawing.PointF, _
                               ByVal P2 As System.Drawing.PointF, _
                               ByRef a As Single, _
                               ByRef b As Single, _
                               ByRef vertical As Boolean)
        If P2.X = P1.X Then
            a = 0
            b = P2.X
            vertical = True
        Else
            a = (P2.Y - P1.Y) / (P2.X - P1.X)
            b = P1.Y - (a * P1.X)
            vertical = False
        End If
    End Sub

    'Retrieve perpendicular line passsing by a given point
    Friend Sub GetPerpendicularLineEquation(ByVal P As System.Drawing.PointF, _
                                            ByVal a As Single, _
                                            ByVal b As Single, _
                                            ByRef ap As Single, _
                                            ByRef bp As Single, _
                                            ByRef vertical As Boolean)
        If a = 0 Then
            ap = 0
            bp = P.X
            vertical = True
        Else
            ap = -(1 / a)
            bp = P.Y - (ap * P.X)
            vertical = False
        End If
    End Sub

    'Retrieve the intersection point from two lines
    Friend Function GetIntersection(ByVal a As Single, ByVal b As Single, ByVal ap As Single, ByVal bp As Single) As System.Drawing.PointF
        GetIntersection = New PointF
        GetIntersection.X = (bp - b) / (a - ap)
        GetIntersection.Y = (a * GetIntersection.X) + b
    End Function

    'Retrieve the size of the biggest circle fits into a given rectangle
    Friend Function GetMaxCircleRectRadius(ByVal RectWidth As Single, ByVal RectHeight As Single) As Single
        Return Math.Min(RectWidth, RectHeight) / 2
    End Function

#End Region

End Module
