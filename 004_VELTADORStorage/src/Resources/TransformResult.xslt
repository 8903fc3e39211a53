<?xml version="1.0" encoding="utf-8"?>
<!-- Test XML (Result/Props with flat Group/Item elements) -> result XML. The root's
     attributes and every Group and Item of Props are copied; an item in the excluded list is
     left out. Each question item (OT 4) gets the next Seq and OverallSeq from the transform
     object (urn:user-objects); the top group gets LastSeq, the root OverallLastSeq. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
                xmlns:user="urn:user-objects" exclude-result-prefixes="user">
  <xsl:output method="xml" omit-xml-declaration="yes" />

  <xsl:variable name="questions" select="count(/Result/Props/Item[@OT = '4' and user:includeItem(string(@Name)) = 1])" />

  <xsl:template match="/Result">
    <Result>
      <xsl:copy-of select="@*" />
      <xsl:attribute name="OverallLastSeq">
        <xsl:value-of select="user:getOverallSequence() + $questions" />
      </xsl:attribute>
      <Props>
        <xsl:apply-templates select="Props/Group | Props/Item" />
      </Props>
    </Result>
  </xsl:template>

  <xsl:template match="Group">
    <Group>
      <xsl:copy-of select="@*" />
      <xsl:if test="not(@Parent)">
        <xsl:attribute name="LastSeq">
          <xsl:value-of select="user:getSequence() + $questions" />
        </xsl:attribute>
      </xsl:if>
    </Group>
  </xsl:template>

  <xsl:template match="Item">
    <xsl:if test="user:includeItem(string(@Name)) = 1">
      <Item>
        <xsl:copy-of select="@*" />
        <xsl:if test="@OT = '4'">
          <xsl:attribute name="Seq">
            <xsl:value-of select="user:incSequence()" />
          </xsl:attribute>
          <xsl:attribute name="OverallSeq">
            <xsl:value-of select="user:incOverallSequence()" />
          </xsl:attribute>
        </xsl:if>
      </Item>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
