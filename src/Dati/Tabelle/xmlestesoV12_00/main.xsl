<?xml version="1.0" encoding="utf-8"?>
<!-- Calculation data (datiCalcolo) added to the regional APE exports of format 12.00 (Piemonte, Valle d'Aosta,
     Friuli-Venezia Giulia, Abruzzo, Sicilia, Liguria). Input: the project (MasterClima) with the calculation
     results under Output. The program sets gIDZona to the guid of the zone exported ('' for the whole building)
     and fills latitudineGIS, longitudineGIS and indirizzo from ape2015 after the transform. The first child of
     the output root is what the program inserts beside ape2015. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
    <xsl:output method="xml" indent="yes"/>
    <xsl:variable name="gIDZona" select="''"/>
    <xsl:variable name="ep" select="/*/Output/Calcolo_11300/Edifici/Edificio[1]/EP"/>
    <xsl:variable name="sel" select="$ep/Edificio[$gIDZona = ''] | $ep/Zona[$gIDZona != '' and @guid = $gIDZona]"/>
    <xsl:template match="/">
        <xmlesteso>
            <datiCalcolo>
                <datiGenerali>
                    <latitudineGIS/>
                    <longitudineGIS/>
                    <indirizzo/>
                    <idZona><xsl:value-of select="$gIDZona"/></idZona>
                    <volumeLordo><xsl:value-of select="$sel/Volume_Lordo"/></volumeLordo>
                    <destinazioneUso><xsl:value-of select="$sel/Destinazione_Uso/Codice"/></destinazioneUso>
                </datiGenerali>
                <servizi>
                    <xsl:for-each select="$sel/*[Incluso]">
                        <servizio>
                            <nome><xsl:value-of select="name()"/></nome>
                            <incluso><xsl:value-of select="Incluso"/></incluso>
                            <epnren><xsl:value-of select="EP"/></epnren>
                            <epren><xsl:value-of select="EPren"/></epren>
                            <eptot><xsl:value-of select="EPtot"/></eptot>
                        </servizio>
                    </xsl:for-each>
                </servizi>
            </datiCalcolo>
        </xmlesteso>
    </xsl:template>
</xsl:stylesheet>
