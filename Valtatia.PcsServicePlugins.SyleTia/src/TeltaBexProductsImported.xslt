<?xml version="1.0" encoding="utf-8"?>
<!-- E-mail of the products the TeltaBex product sync created: Report/DateTime and Report/Imported/Product. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" />
  <xsl:template match="/Report">
    <html>
      <head><title>TeltaBex products imported</title></head>
      <body>
        <p><xsl:value-of select="count(Imported/Product)" /> new product(s) were created from TeltaBex on <xsl:value-of select="DateTime" />.</p>
        <table border="1">
          <tr><th>Product code</th><th>Barcode</th><th>TeltaBex product ID</th><th>Description</th></tr>
          <xsl:for-each select="Imported/Product">
            <tr>
              <td><xsl:value-of select="Pcs/fldProductCode" /></td>
              <td><xsl:value-of select="Barcode" /></td>
              <td><xsl:value-of select="TeltaBex/ProductID" /></td>
              <td><xsl:value-of select="TeltaBex/FullDescription" /></td>
            </tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
