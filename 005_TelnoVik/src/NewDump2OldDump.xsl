<?xml version="1.0" encoding="utf-8"?>
<!--
  Geometry export, second stage: the datasets the exporter wrote (GxDEExport/WorkspaceDefinition/
  Dataset, each Record holding its fields as attributes and its shape as Part/Point) become the RAS
  geometry file, in the names of the RAS GIS export:
    GIS2RAS/StreamNetwork/Reach (StreamID, ReachID, FromNode, ToNode)/CenterLine/Point
    GIS2RAS/CrossSections/CrossSection (StreamID, ReachID, Station)/CutLine/Point,
      BankPositions (LeftBank, RightBank), ReachLengths (LeftOverbank, Channel, RightOverbank)
  A dataset is known by its fields: stream centre lines hold FromNode, cut lines ProfileM; their 3D
  copies (Riv2DID, XS2DID: the HydroID of the 2D feature, beside copies of the 2D fields) give the
  shape, with elevations, while the 2D feature gives the attributes. Points keep every coordinate
  the exporter wrote.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="utf-8" />

  <xsl:variable name="streams2d" select="//Dataset[Fields/Field/@Name='FromNode'][Fields/Field/@Name='RiverCode'][not(Fields/Field/@Name='Riv2DID')]/Records/Record" />
  <xsl:variable name="streams3d" select="//Dataset[Fields/Field/@Name='Riv2DID']/Records/Record" />
  <xsl:variable name="xs2d" select="//Dataset[Fields/Field/@Name='ProfileM'][Fields/Field/@Name='RiverCode'][not(Fields/Field/@Name='XS2DID')]/Records/Record" />
  <xsl:variable name="xs3d" select="//Dataset[Fields/Field/@Name='XS2DID']/Records/Record" />

  <xsl:template match="/">
    <GIS2RAS>
      <StreamNetwork>
        <xsl:for-each select="$streams2d">
          <xsl:variable name="id" select="@HydroID" />
          <Reach StreamID="{@RiverCode}" ReachID="{@ReachCode}" FromNode="{@FromNode}" ToNode="{@ToNode}">
            <CenterLine>
              <xsl:call-template name="points">
                <xsl:with-param name="shape2d" select="." />
                <xsl:with-param name="shape3d" select="$streams3d[@Riv2DID = $id]" />
              </xsl:call-template>
            </CenterLine>
          </Reach>
        </xsl:for-each>
      </StreamNetwork>
      <CrossSections>
        <xsl:for-each select="$xs2d">
          <xsl:variable name="id" select="@HydroID" />
          <CrossSection StreamID="{@RiverCode}" ReachID="{@ReachCode}" Station="{@ProfileM}">
            <CutLine>
              <xsl:call-template name="points">
                <xsl:with-param name="shape2d" select="." />
                <xsl:with-param name="shape3d" select="$xs3d[@XS2DID = $id]" />
              </xsl:call-template>
            </CutLine>
            <BankPositions LeftBank="{@LeftBank}" RightBank="{@RightBank}" />
            <ReachLengths LeftOverbank="{@LLength}" Channel="{@ChLength}" RightOverbank="{@RLength}" />
          </CrossSection>
        </xsl:for-each>
      </CrossSections>
    </GIS2RAS>
  </xsl:template>

  <!-- The points of the 3D copy when there is one, else of the 2D feature, all parts in order. -->
  <xsl:template name="points">
    <xsl:param name="shape2d" />
    <xsl:param name="shape3d" />
    <xsl:choose>
      <xsl:when test="$shape3d">
        <xsl:for-each select="$shape3d[1]/*/Part/Point"><Point><xsl:copy-of select="@*" /></Point></xsl:for-each>
      </xsl:when>
      <xsl:otherwise>
        <xsl:for-each select="$shape2d/*/Part/Point"><Point><xsl:copy-of select="@*" /></Point></xsl:for-each>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
