<?xml version="1.0" encoding="utf-8"?>
<!-- Test definition -> cached test XML in the flat Result/Props layout. A definition built as a
     tree (Test with nested Group/Item elements, each holding its values as Properties child
     elements; Report groups holding their Properties and Item children) is flattened:
     - each Group and Item under Test becomes an element of Props with its attributes, its
       properties as attributes (renamed to the names the engine reads: ObjectType OT, Pretest PT,
       AllowPrevious AP as True/False, GroupedFor GFD, Discrimination Dscrm, GuessProbability
       Guess, the four Probability* PR1-PR4; the RP elements as one "~~G1~~G2~~" list) and the
       Key of its enclosing group as Parent;
     - the Test's attributes go on the root;
     - each Report group gets its Index, its ReportID (its Name unless it has one), the ReportID
       of an enclosing report group as ParentID, and its properties as attributes; the items the
       groups hold become Report/Item elements in key order, their text the groups' ReportIDs
       joined by "~~".
     What is already flat (no Group/Item under Test, report groups without children) is copied
     as it stands. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" />

  <xsl:key name="reportItems" match="Report//Group/Item" use="@Key" />

  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()" />
    </xsl:copy>
  </xsl:template>

  <xsl:template match="/*">
    <Result>
      <xsl:copy-of select="@* | Test[Group | Item]/@*" />
      <xsl:apply-templates select="node()" />
    </Result>
  </xsl:template>

  <xsl:template match="Test">
    <xsl:copy>
      <xsl:apply-templates select="@* | node()[not(self::Group or self::Item)]" />
    </xsl:copy>
    <xsl:if test="not(../Props)">
      <Props>
        <xsl:apply-templates select=".//Group | .//Item" mode="props" />
      </Props>
    </xsl:if>
  </xsl:template>

  <xsl:template match="Props">
    <xsl:copy>
      <xsl:apply-templates select="@* | node()" />
      <xsl:apply-templates select="../Test//Group | ../Test//Item" mode="props" />
    </xsl:copy>
  </xsl:template>

  <xsl:template match="Group | Item" mode="props">
    <xsl:copy>
      <xsl:apply-templates select="Properties/*[not(self::RP)]" mode="property" />
      <xsl:if test="Properties/RP">
        <xsl:attribute name="RP">~~<xsl:for-each select="Properties/RP"><xsl:value-of select="." />~~</xsl:for-each></xsl:attribute>
      </xsl:if>
      <xsl:copy-of select="@*" />
      <xsl:if test="parent::Group">
        <xsl:attribute name="Parent">
          <xsl:value-of select="../@Key" />
        </xsl:attribute>
      </xsl:if>
    </xsl:copy>
  </xsl:template>

  <xsl:template match="*" mode="property">
    <xsl:variable name="name">
      <xsl:choose>
        <xsl:when test="self::ObjectType">OT</xsl:when>
        <xsl:when test="self::Pretest">PT</xsl:when>
        <xsl:when test="self::AllowPrevious">AP</xsl:when>
        <xsl:when test="self::GroupedFor">GFD</xsl:when>
        <xsl:when test="self::Discrimination">Dscrm</xsl:when>
        <xsl:when test="self::GuessProbability">Guess</xsl:when>
        <xsl:when test="self::ProbabilityBelowAverage">PR1</xsl:when>
        <xsl:when test="self::ProbabilityAverage">PR2</xsl:when>
        <xsl:when test="self::ProbabilityAboveAverage">PR3</xsl:when>
        <xsl:when test="self::ProbabilityExcellent">PR4</xsl:when>
        <xsl:otherwise><xsl:value-of select="local-name()" /></xsl:otherwise>
      </xsl:choose>
    </xsl:variable>
    <xsl:attribute name="{$name}">
      <xsl:choose>
        <xsl:when test="self::AllowPrevious and . = '0'">False</xsl:when>
        <xsl:when test="self::AllowPrevious">True</xsl:when>
        <xsl:otherwise><xsl:value-of select="." /></xsl:otherwise>
      </xsl:choose>
    </xsl:attribute>
  </xsl:template>

  <xsl:template match="Report">
    <xsl:copy>
      <xsl:copy-of select="@*" />
      <xsl:apply-templates select=".//Group" mode="report" />
      <xsl:copy-of select="node()[not(self::Group)]" />
      <xsl:for-each select=".//Group/Item[generate-id() = generate-id(key('reportItems', @Key)[1])]">
        <xsl:sort select="@Key" data-type="number" />
        <Item Key="{@Key}">
          <xsl:for-each select="key('reportItems', @Key)">
            <xsl:if test="position() &gt; 1">~~</xsl:if>
            <xsl:apply-templates select=".." mode="reportId" />
          </xsl:for-each>
        </Item>
      </xsl:for-each>
    </xsl:copy>
  </xsl:template>

  <xsl:template match="Group" mode="report">
    <Group Index="{position()}">
      <xsl:attribute name="ReportID">
        <xsl:apply-templates select="." mode="reportId" />
      </xsl:attribute>
      <xsl:if test="parent::Group">
        <xsl:attribute name="ParentID">
          <xsl:apply-templates select=".." mode="reportId" />
        </xsl:attribute>
      </xsl:if>
      <xsl:apply-templates select="Properties/*" mode="property" />
      <xsl:copy-of select="@*" />
    </Group>
  </xsl:template>

  <xsl:template match="Group" mode="reportId">
    <xsl:value-of select="@ReportID" />
    <xsl:if test="not(@ReportID)">
      <xsl:value-of select="@Name" />
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>
