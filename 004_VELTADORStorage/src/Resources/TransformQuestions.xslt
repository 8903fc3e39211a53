<?xml version="1.0" encoding="utf-8"?>
<!-- Result XML -> the question items (OT 4 with a Seq) in Seq order, as <Items><Item .../></Items>. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" />
  <xsl:template match="/Result">
    <Items>
      <xsl:for-each select="Props/Item[@OT = '4' and @Seq]">
        <xsl:sort select="@Seq" data-type="number" />
        <Item>
          <xsl:copy-of select="@*" />
        </Item>
      </xsl:for-each>
    </Items>
  </xsl:template>
</xsl:stylesheet>
