''' <summary>
''' Defines the assembly-qualified type names of the Office ribbon designer and its CodeDom
''' serializers as string constants, so design-time attributes can refer to those types by name.
''' </summary>
Friend Module DesignTimeConstants
    Public Const RibbonTypeSerializer = _
        "Microsoft.VisualStudio.Tools.Office.Ribbon.Serialization.RibbonTypeCodeDomSerializer, Microsoft.VisualStudio.Tools.Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"

    Public Const RibbonBaseTypeSerializer = _
        "System.ComponentModel.Design.Serialization.TypeCodeDomSerializer, System.Design"

    Public Const RibbonDesigner = _
        "Microsoft.VisualStudio.Tools.Office.Ribbon.Design.RibbonDesigner, Microsoft.VisualStudio.Tools.Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"
End Module
