<?xml version="1.0" encoding="utf-8"?>
<!--
  Copies a form definition for a client and leaves out the nodes that only the server reads:
  the content placeholder of the header (document generation), the metadata elements (document
  generation), the response metadata fields (response metadata generation) and the recurrence of
  an escalation (workflow generation). The form engine never reads them; every other node stays.
-->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="@*|node()">
    <xsl:copy>
      <xsl:apply-templates select="@*|node()"/>
    </xsl:copy>
  </xsl:template>

  <xsl:template match="/*/HeaderInfo/ContentBookmark|/*/HeaderInfo/ContentBookmarkType|/*/MetadataInfo|ResponseMetadataField|Escalation/Recurrence"/>
</xsl:stylesheet>
