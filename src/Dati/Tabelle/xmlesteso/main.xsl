<?xml version="1.0" encoding="utf-8"?>
<!-- Calculation data (datiCalcolo) added to the Emilia-Romagna SaCe export. Input: the project (MasterClima)
     with the calculation results under Output and the certificate's ape2015. The program sets, in this order,
     gRegioneER (true()), gIDZona (guid of the zone exported, '' for the whole building) and gERST (useful
     solar thermal energy of the certificate's systems, only when positive). The first child of the output root
     is what the program inserts after Certificato; its impianti part is kept only for a combined system. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
    <xsl:output method="xml" indent="yes"/>
    <xsl:variable name="gRegioneER" select="false()"/>
    <xsl:variable name="gIDZona" select="''"/>
    <xsl:variable name="gERST" select="0"/>
    <xsl:variable name="ep" select="/*/Output/Calcolo_11300/Edifici/Edificio[1]/EP"/>
    <xsl:variable name="sel" select="$ep/Edificio[$gIDZona = ''] | $ep/Zona[$gIDZona != '' and @guid = $gIDZona]"/>
    <xsl:template match="/">
        <xmlesteso>
            <datiCalcolo>
                <datiGenerali>
                    <regioneER><xsl:value-of select="$gRegioneER"/></regioneER>
                    <idZona><xsl:value-of select="$gIDZona"/></idZona>
                    <energiaSolareTermicaUtile><xsl:value-of select="$gERST"/></energiaSolareTermicaUtile>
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
                <impianti>
                    <xsl:for-each select="/*/ape2015/datiImpianti/*/impianto">
                        <impianto>
                            <servizio><xsl:value-of select="name(..)"/></servizio>
                            <tipoImpianto><xsl:value-of select="tipoImpianto"/></tipoImpianto>
                            <descrizioneImpianto><xsl:value-of select="descrizioneImpianto"/></descrizioneImpianto>
                            <potenzaNominale><xsl:value-of select="potenzaNominale"/></potenzaNominale>
                        </impianto>
                    </xsl:for-each>
                </impianti>
            </datiCalcolo>
        </xmlesteso>
    </xsl:template>
</xsl:stylesheet>
