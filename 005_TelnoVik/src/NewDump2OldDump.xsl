<?xml version="1.0" encoding="utf-8"?>
<!--
  Geometry export, second stage: the datasets the exporter wrote (GxDEExport/WorkspaceDefinition/
  Dataset, each Record holding its fields as attributes and its shape as Part/Point) become the RAS
  geometry file, in the names of the RAS GIS export:
    GIS2RAS/StreamNetwork/EndPoint (NodeID, X, Y, Z: the stream nodes),
      Reach (StreamID, ReachID, FromNode, ToNode)/CenterLine/Point
    GIS2RAS/CrossSections/CrossSection (StreamID, ReachID, Station, NodeName)/CutLine/Point,
      BankPositions (LeftBank, RightBank), ReachLengths (LeftOverbank, Channel, RightOverbank),
      NValues/NValue, LeveePositions/LeveePosition, IneffectivePositions/IneffectivePosition,
      BlockedPositions/BlockedPosition (the position tables' own fields, ordered along the cut line;
      ineffective and blocked positions add Elevation: UserElev where set, else the higher of
      BegElev and EndElev)
    GIS2RAS/BankLines/BankLine, FlowPaths/FlowPath, Levees/Levee: the fields, and Line/Point
    GIS2RAS/Bridges/Bridge, InlineStructures/InlineStructure, LateralStructures/LateralStructure,
      SAConnections/SAConnection: the fields, and CutLine/Point
    GIS2RAS/StorageAreas/StorageArea: the fields, Polygon/Point and ElevationVolume/Value
      (Elevation, Volume, Area; rising; of the first elevation-volume table that has the area)
  A dataset is known by its fields: stream centre lines hold FromNode, cut lines ProfileM (without
  the structures' TopWidth); their 3D copies (Riv2DID, XS2DID and the like: the HydroID of the 2D
  feature, beside copies of the 2D fields) give the shape, with elevations, while the 2D feature
  gives the attributes. Bank lines, levees, the three kinds of structures and storage areas, whose
  fields tell them from no other dataset, are known by their default names. Points keep every
  coordinate the exporter wrote.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" encoding="utf-8" />

  <xsl:variable name="streams2d" select="//Dataset[Fields/Field/@Name='FromNode'][Fields/Field/@Name='RiverCode'][not(Fields/Field/@Name='Riv2DID')]/Records/Record" />
  <xsl:variable name="streams3d" select="//Dataset[Fields/Field/@Name='Riv2DID']/Records/Record" />
  <xsl:variable name="xs2d" select="//Dataset[Fields/Field/@Name='ProfileM'][Fields/Field/@Name='RiverCode'][not(Fields/Field/@Name='XS2DID')][not(Fields/Field/@Name='TopWidth')]/Records/Record" />
  <xsl:variable name="xs3d" select="//Dataset[Fields/Field/@Name='XS2DID'][Fields/Field/@Name='ProfileM']/Records/Record" />
  <xsl:variable name="nvalues" select="//Dataset[Fields/Field/@Name='N_Value'][Fields/Field/@Name='XS2DID']/Records/Record" />
  <xsl:variable name="levees3d" select="//Dataset[Fields/Field/@Name='Lev2DID'][not(Fields/Field/@Name='XS2DID')]/Records/Record" />
  <xsl:variable name="leveepos" select="//Dataset[Fields/Field/@Name='Lev2DID'][Fields/Field/@Name='XS2DID']/Records/Record" />
  <xsl:variable name="ineffpos" select="//Dataset[Fields/Field/@Name='IA2DID']/Records/Record" />
  <xsl:variable name="blockedpos" select="//Dataset[Fields/Field/@Name='BO2DID']/Records/Record" />
  <xsl:variable name="evs" select="//Dataset[Fields/Field/@Name='SAID'][Fields/Field/@Name='Volume']" />
  <xsl:variable name="conns3d" select="//Dataset[Fields/Field/@Name='SAC2DID']/Records/Record" />

  <xsl:template match="/">
    <GIS2RAS>
      <StreamNetwork>
        <xsl:for-each select="//Dataset[Fields/Field/@Name='NodeID']/Records/Record">
          <EndPoint><xsl:copy-of select="@NodeID | @X | @Y | @Z" /></EndPoint>
        </xsl:for-each>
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
            <xsl:copy-of select="@NodeName" />
            <CutLine>
              <xsl:call-template name="points">
                <xsl:with-param name="shape2d" select="." />
                <xsl:with-param name="shape3d" select="$xs3d[@XS2DID = $id]" />
              </xsl:call-template>
            </CutLine>
            <BankPositions LeftBank="{@LeftBank}" RightBank="{@RightBank}" />
            <ReachLengths LeftOverbank="{@LLength}" Channel="{@ChLength}" RightOverbank="{@RLength}" />
            <NValues>
              <xsl:for-each select="$nvalues[@XS2DID = $id]">
                <xsl:sort select="@Fraction" data-type="number" />
                <NValue><xsl:copy-of select="@*[name() != 'OBJECTID' and name() != 'XS2DID']" /></NValue>
              </xsl:for-each>
            </NValues>
            <LeveePositions>
              <xsl:for-each select="$leveepos[@XS2DID = $id]">
                <xsl:sort select="@Fraction" data-type="number" />
                <LeveePosition><xsl:copy-of select="@*[name() != 'OBJECTID' and name() != 'XS2DID']" /></LeveePosition>
              </xsl:for-each>
            </LeveePositions>
            <IneffectivePositions>
              <xsl:for-each select="$ineffpos[@XS2DID = $id]">
                <xsl:sort select="@BegFrac" data-type="number" />
                <IneffectivePosition><xsl:call-template name="position" /></IneffectivePosition>
              </xsl:for-each>
            </IneffectivePositions>
            <BlockedPositions>
              <xsl:for-each select="$blockedpos[@XS2DID = $id]">
                <xsl:sort select="@BegFrac" data-type="number" />
                <BlockedPosition><xsl:call-template name="position" /></BlockedPosition>
              </xsl:for-each>
            </BlockedPositions>
          </CrossSection>
        </xsl:for-each>
      </CrossSections>
      <BankLines>
        <xsl:for-each select="//Dataset[@Name='Banks']/Records/Record">
          <BankLine><xsl:call-template name="feature"><xsl:with-param name="line" select="'Line'" /></xsl:call-template></BankLine>
        </xsl:for-each>
      </BankLines>
      <FlowPaths>
        <xsl:for-each select="//Dataset[Fields/Field/@Name='LineType']/Records/Record">
          <FlowPath><xsl:call-template name="feature"><xsl:with-param name="line" select="'Line'" /></xsl:call-template></FlowPath>
        </xsl:for-each>
      </FlowPaths>
      <Levees>
        <xsl:for-each select="//Dataset[@Name='Levees']/Records/Record">
          <xsl:variable name="id" select="@HydroID" />
          <Levee>
            <xsl:call-template name="feature">
              <xsl:with-param name="line" select="'Line'" />
              <xsl:with-param name="shape3d" select="$levees3d[@Lev2DID = $id]" />
            </xsl:call-template>
          </Levee>
        </xsl:for-each>
      </Levees>
      <Bridges>
        <xsl:for-each select="//Dataset[@Name='Bridges']/Records/Record">
          <xsl:variable name="id" select="@HydroID" />
          <Bridge><xsl:call-template name="feature"><xsl:with-param name="shape3d" select="//Dataset[Fields/Field/@Name='BC2DID']/Records/Record[@BC2DID = $id]" /></xsl:call-template></Bridge>
        </xsl:for-each>
      </Bridges>
      <InlineStructures>
        <xsl:for-each select="//Dataset[@Name='InlineStructures']/Records/Record">
          <xsl:variable name="id" select="@HydroID" />
          <InlineStructure><xsl:call-template name="feature"><xsl:with-param name="shape3d" select="//Dataset[Fields/Field/@Name='IS2DID']/Records/Record[@IS2DID = $id]" /></xsl:call-template></InlineStructure>
        </xsl:for-each>
      </InlineStructures>
      <LateralStructures>
        <xsl:for-each select="//Dataset[@Name='LateralStructures']/Records/Record">
          <xsl:variable name="id" select="@HydroID" />
          <LateralStructure><xsl:call-template name="feature"><xsl:with-param name="shape3d" select="//Dataset[Fields/Field/@Name='LS2DID']/Records/Record[@LS2DID = $id]" /></xsl:call-template></LateralStructure>
        </xsl:for-each>
      </LateralStructures>
      <StorageAreas>
        <xsl:for-each select="//Dataset[@Name='StorArea']/Records/Record">
          <xsl:variable name="id" select="@HydroID" />
          <StorageArea>
            <xsl:call-template name="feature"><xsl:with-param name="line" select="'Polygon'" /></xsl:call-template>
            <ElevationVolume>
              <xsl:for-each select="$evs[Records/Record/@SAID = $id][1]/Records/Record[@SAID = $id]">
                <xsl:sort select="@Elevation" data-type="number" />
                <Value><xsl:copy-of select="@Elevation | @Volume | @Area" /></Value>
              </xsl:for-each>
            </ElevationVolume>
          </StorageArea>
        </xsl:for-each>
      </StorageAreas>
      <SAConnections>
        <xsl:for-each select="//Dataset[Fields/Field/@Name='DSSA'][not(Fields/Field/@Name='SAC2DID')]/Records/Record">
          <xsl:variable name="id" select="@HydroID" />
          <SAConnection><xsl:call-template name="feature"><xsl:with-param name="shape3d" select="$conns3d[@SAC2DID = $id]" /></xsl:call-template></SAConnection>
        </xsl:for-each>
      </SAConnections>
    </GIS2RAS>
  </xsl:template>

  <!-- A feature's fields (but OBJECTID) and its points, 3D where its profile has them, as the named element. -->
  <xsl:template name="feature">
    <xsl:param name="line" select="'CutLine'" />
    <xsl:param name="shape3d" select="/.." />
    <xsl:copy-of select="@*[name() != 'OBJECTID']" />
    <xsl:element name="{$line}">
      <xsl:call-template name="points">
        <xsl:with-param name="shape2d" select="." />
        <xsl:with-param name="shape3d" select="$shape3d" />
      </xsl:call-template>
    </xsl:element>
  </xsl:template>

  <!-- An ineffective or blocked position's fields (but OBJECTID and XS2DID) and its Elevation. -->
  <xsl:template name="position">
    <xsl:copy-of select="@*[name() != 'OBJECTID' and name() != 'XS2DID']" />
    <xsl:attribute name="Elevation">
      <xsl:choose>
        <xsl:when test="@UserElev"><xsl:value-of select="@UserElev" /></xsl:when>
        <xsl:when test="number(@BegElev) &gt;= number(@EndElev)"><xsl:value-of select="@BegElev" /></xsl:when>
        <xsl:otherwise><xsl:value-of select="@EndElev" /></xsl:otherwise>
      </xsl:choose>
    </xsl:attribute>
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
