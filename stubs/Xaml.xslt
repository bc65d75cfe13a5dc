<?xml version="1.0" encoding="utf-8"?>
<!-- Stand-in for the XAML compiler's code generation (UWP): writes the partial class of a .xaml file, marked
     DesignerGenerated, with a field per x:Name of its element's type and an InitializeComponent that loads the
     markup through Application.LoadComponent; for the Application also the Sub Main that starts it. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
                xmlns:x="http://schemas.microsoft.com/winfx/2006/xaml">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:param name="file"/>
  <xsl:variable name="nl" select="'&#10;'"/>
  <xsl:template match="/*">
    <xsl:text>' Generated from </xsl:text><xsl:value-of select="$file"/><xsl:text> by stubs/Xaml.xslt&#10;</xsl:text>
    <xsl:text>&lt;Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()&gt;&#10;Partial Class </xsl:text>
    <xsl:value-of select="@x:Class"/><xsl:value-of select="$nl"/>
    <xsl:for-each select="//*[@x:Name]">
      <xsl:text>    Friend </xsl:text><xsl:value-of select="@x:Name"/><xsl:text> As Global.Windows.UI.Xaml.</xsl:text>
      <xsl:choose>
        <xsl:when test="local-name() = 'Rectangle'">Shapes.</xsl:when>
        <xsl:otherwise>Controls.</xsl:otherwise>
      </xsl:choose>
      <xsl:value-of select="local-name()"/><xsl:value-of select="$nl"/>
    </xsl:for-each>
    <xsl:text>    Public Sub InitializeComponent()&#10;</xsl:text>
    <xsl:text>        Global.Windows.UI.Xaml.Application.LoadComponent(Me, New Global.System.Uri("ms-appx:///</xsl:text>
    <xsl:value-of select="$file"/><xsl:text>"))&#10;    End Sub&#10;</xsl:text>
    <xsl:if test="local-name() = 'Application'">
      <xsl:text>    Shared Sub Main()&#10;</xsl:text>
      <xsl:text>        Global.Windows.UI.Xaml.Application.Start(Function() New </xsl:text>
      <xsl:value-of select="@x:Class"/><xsl:text>())&#10;    End Sub&#10;</xsl:text>
    </xsl:if>
    <xsl:text>End Class&#10;</xsl:text>
  </xsl:template>
</xsl:stylesheet>
