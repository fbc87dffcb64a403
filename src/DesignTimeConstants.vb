''' <summary>
''' Holds assembly-qualified type names as string constants: a ribbon code-DOM serializer, a general
''' type code-DOM serializer from System.Design, and the ribbon designer. Both ribbon names give the
''' full version and public key token.
''' </summary>
Friend Module DesignTimeConstants
    Public Const RibbonTypeSerializer As String = _
    "Microsoft.VisualStudio.Tools.Office.Ribbon.Serialization.RibbonTypeCodeDomSerializer, Microsoft.VisualStudio.Tools" & _
    ".Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"
    Public Const RibbonBaseTypeSerializer As String = _
    "System.ComponentModel.Design.Serialization.TypeCodeDomSerializer, System.Design"
    Public Const RibbonDesigner As String = _
   "Microsoft.VisualStudio.Tools.Office.Ribbon.Design.RibbonDesigner, Microsoft.VisualStudio.Tools" & _
   ".Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"
End Module
