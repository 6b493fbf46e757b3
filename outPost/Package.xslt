<?xml version="1.0"?>
<!-- The skin of the package page: a package element, or one item element for a package part. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="package">
    <html>
      <head><title><xsl:value-of select="@name" /></title></head>
      <body>
        <h2><xsl:value-of select="@name" /></h2>
        <table><xsl:apply-templates select="item" /></table>
        <p><a href="FrmItm.aspx?fdr={@id}&amp;f=all.zip">Download all as zip</a></p>
      </body>
    </html>
  </xsl:template>
  <xsl:template match="item">
    <tr>
      <td><xsl:if test="@ext != ''"><img src="FrmItm.aspx?ext={@ext}" alt="" /></xsl:if></td>
      <td><xsl:if test="@image = 'true'"><img src="FrmItm.aspx?img={@id}&amp;s=64" alt="" /></xsl:if></td>
      <td>
        <xsl:choose>
          <xsl:when test="@folder = 'true'"><a href="FrmItm.aspx?fdr={@group}!{@id}"><xsl:value-of select="@name" /></a></xsl:when>
          <xsl:otherwise><a href="FrmItm.aspx?id={@group}!{@id}{@ext}"><xsl:value-of select="@name" /></a></xsl:otherwise>
        </xsl:choose>
        <xsl:if test="@ext = '.flv'"> <a href="FrmItm.aspx?flaid={@id}">play</a></xsl:if>
      </td>
      <td><xsl:value-of select="@size" /> bytes</td>
      <td><xsl:value-of select="@path" /></td>
    </tr>
  </xsl:template>
</xsl:stylesheet>
