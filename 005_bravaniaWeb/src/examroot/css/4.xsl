<?xml version="1.0" encoding="utf-8"?>
<!-- The exam paper as an answer form. The key file holds every key encoded, so every answer is sent encoded (exam.js). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="html" encoding="utf-8" indent="no" />
<xsl:template match="/paper">
<html>
<head><meta charset="utf-8" /><title><xsl:value-of select="title" /></title>
<script type="text/javascript" src="/examroot/css/exam.js" charset="utf-8"></script>
</head>
<body onload="exam.start('abcdef')">
<h2><xsl:value-of select="title" /></h2>
<p class="sitting">剩余时间 <span id="remaining"></span></p>
<form id="answers" method="post" action="submit.aspx?op=sv">
<input type="hidden" name="_keyp" value="{keypath}" />
<xsl:apply-templates select="main/theme" />
<p class="sitting"><input type="button" value="保存" onclick="exam.send('sv')" /> <input type="button" value="交卷" onclick="exam.send('sm')" /></p>
</form>
</body>
</html>
</xsl:template>
<xsl:template match="theme">
<h3><xsl:number count="theme" />、<xsl:value-of select="@explation" /></h3>
<xsl:apply-templates select="test[describe]" />
</xsl:template>
<xsl:template match="test">
<xsl:variable name="class" select="../@class" />
<xsl:variable name="id" select="@id" />
<div class="test">
<p><xsl:number count="test" />. <span class="html"><xsl:value-of select="describe/content" /></span> （<xsl:value-of select="@point" />分）</p>
<xsl:choose>
<xsl:when test="$class = 0 or $class = 5">
<xsl:for-each select="describe/*[starts-with(name(), 'content') and string-length(name()) = 8 and . != '']">
<label><input type="radio" name="{substring('af', 1 + ($class = 5), 1)}{$id}" value="{substring(name(), 8, 1)}" /> <xsl:value-of select="translate(substring(name(), 8, 1), 'abcdef', 'ABCDEF')" />. <span class="html"><xsl:value-of select="." /></span></label><br />
</xsl:for-each>
</xsl:when>
<xsl:when test="$class = 1">
<input type="hidden" name="b{$id}" class="letters" />
<xsl:for-each select="describe/*[starts-with(name(), 'content') and string-length(name()) = 8 and . != '']">
<label><input type="checkbox" class="b{$id}" value="{substring(name(), 8, 1)}" /> <xsl:value-of select="translate(substring(name(), 8, 1), 'abcdef', 'ABCDEF')" />. <span class="html"><xsl:value-of select="." /></span></label><br />
</xsl:for-each>
</xsl:when>
<xsl:when test="$class = 3">
<label><input type="radio" name="d{$id}" value="True" /> √</label> <label><input type="radio" name="d{$id}" value="False" /> ×</label>
</xsl:when>
<xsl:when test="$class = 4">
<textarea name="e{$id}" rows="4" cols="60"></textarea>
</xsl:when>
</xsl:choose>
<xsl:apply-templates select="theme" />
</div>
</xsl:template>
</xsl:stylesheet>
