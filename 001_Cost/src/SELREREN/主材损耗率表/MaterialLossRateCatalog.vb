' Supplies a table of titled sections, each holding rows of four text fields (project name, unit,
' rate text, remark), and stores an imported table in SQLite. GetSections returns the stored table
' when one can be read. If the database is empty or cannot be read, it falls back to a legacy XML
' file in the data folder, and failing that to a built-in default table built in code. Every path
' that reads or saves data passes it through NormalizeSections. That method trims text and drops
' sections without a title, rows without a project name and sections left with no rows. SQLite
' holds the table in two tables, rows linked to sections by section id, and saving replaces both
' in one transaction.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace SELREREN.主材损耗率表
''' <summary>
''' Has only shared members, so callers use the class name directly. Every read path builds new
''' section and row objects on each call, so a caller can edit the lists it receives without
''' touching the stored data or later results.
''' </summary>
Public NotInheritable Class MaterialLossRateCatalog

    ''' <summary>
    ''' The private constructor keeps callers from creating instances of a class that holds no
    ''' instance state.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing is cached, so every call opens SQLite and may also reread the XML file. Callers that
    ''' need the table often should keep the result. Errors from reading are swallowed inside
    ''' LoadImportedSections, so this call shows a broken database only by returning the defaults.
    ''' </summary>
    Public Shared Function GetSections() As List(Of MaterialLossRateSection)
        Dim importedSections = LoadImportedSections()
        ' LoadImportedSections reports "no data" as Nothing, but the count is also tested, so an
        ' empty list would fall through to the defaults too.
        If importedSections IsNot Nothing AndAlso importedSections.Count > 0 Then
            Return importedSections
        End If

        ' The defaults are built in memory and never saved here, so the database stays empty until
        ' SaveImportedSections runs or a legacy file is copied in.
        Return CreateDefaultSections()
    End Function

    ''' <summary>
    ''' Builds the default table as an in-memory XElement tree, then reads it back with the same
    ''' GetAttributeValue calls the legacy file loader uses, so defaults and file data become
    ''' objects the same way. The order of sections and rows written here is the order callers
    ''' receive.
    ''' </summary>
    Private Shared Function CreateDefaultSections() As List(Of MaterialLossRateSection)
        ' The root is never written to disk; it only gathers the section elements for the
        ' read-back loop further down.
        Dim xmlSections As New XElement("sections")

        ' Each section is a "section" element with a title attribute and "row" children that carry
        ' projectName, unitName, rateText and remark attributes.
        Dim gongPaiShui As New XElement("section")
        gongPaiShui.Add(New XAttribute("title", "给排水工程"))

        Dim gps0 As New XElement("row")
        gps0.Add(New XAttribute("projectName", "PSP钢塑复合管"))
        gps0.Add(New XAttribute("unitName", "m"))
        ' rateText stays a string all the way through this class and is never parsed as a number,
        ' so "1.016" reaches callers exactly as typed here.
        gps0.Add(New XAttribute("rateText", "1.016"))
        gps0.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps0)

        Dim gps1 As New XElement("row")
        gps1.Add(New XAttribute("projectName", "PPR塑料管"))
        gps1.Add(New XAttribute("unitName", "m"))
        gps1.Add(New XAttribute("rateText", "1.016"))
        gps1.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps1)

        Dim gps2 As New XElement("row")
        gps2.Add(New XAttribute("projectName", "UPVC排水管"))
        gps2.Add(New XAttribute("unitName", "m"))
        gps2.Add(New XAttribute("rateText", "1.012"))
        gps2.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps2)

        Dim gps3 As New XElement("row")
        gps3.Add(New XAttribute("projectName", "无缝钢管（高温排水）"))
        gps3.Add(New XAttribute("unitName", "m"))
        gps3.Add(New XAttribute("rateText", "1.03"))
        gps3.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps3)

        Dim gps4 As New XElement("row")
        gps4.Add(New XAttribute("projectName", "橡塑保温管壳/橡上保温板（保温板裹两遍）/岩棉保温"))
        gps4.Add(New XAttribute("unitName", "m3"))
        gps4.Add(New XAttribute("rateText", "1.03"))
        gps4.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps4)

        Dim gps5 As New XElement("row")
        gps5.Add(New XAttribute("projectName", "管道支架"))
        gps5.Add(New XAttribute("unitName", "kg"))
        ' A blank rateText is allowed. NormalizeSections keeps any row with a project name, so
        ' this row survives with an empty rate.
        gps5.Add(New XAttribute("rateText", ""))
        gps5.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps5)

        Dim gps6 As New XElement("row")
        gps6.Add(New XAttribute("projectName", "水管穿墙套管及封堵"))
        gps6.Add(New XAttribute("unitName", "个"))
        gps6.Add(New XAttribute("rateText", ""))
        gps6.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps6)

        Dim gps7 As New XElement("row")
        gps7.Add(New XAttribute("projectName", "砌体墙开孔"))
        gps7.Add(New XAttribute("unitName", "个"))
        gps7.Add(New XAttribute("rateText", ""))
        gps7.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps7)

        Dim gps8 As New XElement("row")
        gps8.Add(New XAttribute("projectName", "剪力墙/楼板开孔"))
        gps8.Add(New XAttribute("unitName", "个"))
        gps8.Add(New XAttribute("rateText", ""))
        gps8.Add(New XAttribute("remark", ""))
        gongPaiShui.Add(gps8)

        xmlSections.Add(gongPaiShui)

        Dim nuanTong As New XElement("section")
        nuanTong.Add(New XAttribute("title", "暖通工程"))

        Dim nt0 As New XElement("row")
        nt0.Add(New XAttribute("projectName", "镀锌通风管道（共板法兰连接）"))
        nt0.Add(New XAttribute("unitName", "m2"))
        nt0.Add(New XAttribute("rateText", "1.18"))
        ' A remark is carried through unchanged apart from trimming; most rows leave it blank.
        nt0.Add(New XAttribute("remark", "现场制作安装"))
        nuanTong.Add(nt0)

        Dim nt1 As New XElement("row")
        nt1.Add(New XAttribute("projectName", "不锈钢通风管道（角钢法兰连接）"))
        nt1.Add(New XAttribute("unitName", "m2"))
        nt1.Add(New XAttribute("rateText", "1.149"))
        nt1.Add(New XAttribute("remark", "现场制作安装"))
        nuanTong.Add(nt1)

        Dim nt2 As New XElement("row")
        nt2.Add(New XAttribute("projectName", "洁净镀锌通风管（角钢法兰连接）"))
        nt2.Add(New XAttribute("unitName", "m2"))
        nt2.Add(New XAttribute("rateText", "1.149"))
        nt2.Add(New XAttribute("remark", "现场制作安装"))
        nuanTong.Add(nt2)

        Dim nt3 As New XElement("row")
        nt3.Add(New XAttribute("projectName", "成品风管软接安装费"))
        nt3.Add(New XAttribute("unitName", "m2"))
        nt3.Add(New XAttribute("rateText", "1.15"))
        nt3.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt3)

        Dim nt4 As New XElement("row")
        nt4.Add(New XAttribute("projectName", "成品风管（角钢/法兰）"))
        nt4.Add(New XAttribute("unitName", "m2"))
        nt4.Add(New XAttribute("rateText", "1.02"))
        nt4.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt4)

        Dim nt5 As New XElement("row")
        nt5.Add(New XAttribute("projectName", "橡塑保温板/铝箔离心玻璃棉板"))
        nt5.Add(New XAttribute("unitName", "m3"))
        nt5.Add(New XAttribute("rateText", "1.08"))
        nt5.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt5)

        Dim nt6 As New XElement("row")
        nt6.Add(New XAttribute("projectName", "橡塑保温管壳（各规格）"))
        nt6.Add(New XAttribute("unitName", "m3"))
        nt6.Add(New XAttribute("rateText", "1.03"))
        nt6.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt6)

        Dim nt7 As New XElement("row")
        nt7.Add(New XAttribute("projectName", "镀锌钢管/无缝钢管/磷酸脱氧无缝紫铜管"))
        nt7.Add(New XAttribute("unitName", "m"))
        nt7.Add(New XAttribute("rateText", "1.03"))
        nt7.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt7)

        Dim nt8 As New XElement("row")
        nt8.Add(New XAttribute("projectName", "UPVC管"))
        nt8.Add(New XAttribute("unitName", "m"))
        nt8.Add(New XAttribute("rateText", "1.012"))
        nt8.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt8)

        Dim nt9 As New XElement("row")
        nt9.Add(New XAttribute("projectName", "风管软接"))
        nt9.Add(New XAttribute("unitName", "m2"))
        nt9.Add(New XAttribute("rateText", ""))
        nt9.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt9)

        Dim nt10 As New XElement("row")
        nt10.Add(New XAttribute("projectName", "风管检查孔"))
        nt10.Add(New XAttribute("unitName", "个"))
        nt10.Add(New XAttribute("rateText", ""))
        nt10.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt10)

        Dim nt11 As New XElement("row")
        nt11.Add(New XAttribute("projectName", "风管穿墙套管及封堵"))
        nt11.Add(New XAttribute("unitName", "个"))
        nt11.Add(New XAttribute("rateText", ""))
        nt11.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt11)

        Dim nt12 As New XElement("row")
        nt12.Add(New XAttribute("projectName", "风管墙体开孔"))
        nt12.Add(New XAttribute("unitName", "个"))
        nt12.Add(New XAttribute("rateText", ""))
        nt12.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt12)

        Dim nt13 As New XElement("row")
        nt13.Add(New XAttribute("projectName", "0.5mm铝板保护层"))
        nt13.Add(New XAttribute("unitName", "m2"))
        nt13.Add(New XAttribute("rateText", ""))
        nt13.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt13)

        Dim nt14 As New XElement("row")
        nt14.Add(New XAttribute("projectName", "管道支架/槽钢支架"))
        nt14.Add(New XAttribute("unitName", "kg"))
        nt14.Add(New XAttribute("rateText", ""))
        nt14.Add(New XAttribute("remark", ""))
        nuanTong.Add(nt14)

        xmlSections.Add(nuanTong)

        Dim qiangDian As New XElement("section")
        qiangDian.Add(New XAttribute("title", "强电"))

        Dim qd0 As New XElement("row")
        qd0.Add(New XAttribute("projectName", "管内/桥架（WDZB-BYJ-2.5mm²）"))
        qd0.Add(New XAttribute("unitName", "m"))
        qd0.Add(New XAttribute("rateText", "1.16"))
        qd0.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd0)

        Dim qd1 As New XElement("row")
        qd1.Add(New XAttribute("projectName", "管内/桥架（WDZB-BYJ-4.0mm²）"))
        qd1.Add(New XAttribute("unitName", "m"))
        qd1.Add(New XAttribute("rateText", "1.1"))
        qd1.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd1)

        Dim qd2 As New XElement("row")
        qd2.Add(New XAttribute("projectName", "管内/桥架（WDZB-BYJ-4.0mm²-25mm²）"))
        qd2.Add(New XAttribute("unitName", "m"))
        qd2.Add(New XAttribute("rateText", "1.05"))
        qd2.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd2)

        Dim qd3 As New XElement("row")
        qd3.Add(New XAttribute("projectName", "Rvv7x1.0mm²"))
        qd3.Add(New XAttribute("unitName", "m"))
        qd3.Add(New XAttribute("rateText", "1.08"))
        qd3.Add(New XAttribute("remark", "控制线"))
        qiangDian.Add(qd3)

        Dim qd4 As New XElement("row")
        qd4.Add(New XAttribute("projectName", "聚碳酸酯塑料管PC"))
        qd4.Add(New XAttribute("unitName", "m"))
        qd4.Add(New XAttribute("rateText", "1.06"))
        qd4.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd4)

        Dim qd5 As New XElement("row")
        qd5.Add(New XAttribute("projectName", "电力电缆"))
        qd5.Add(New XAttribute("unitName", "m"))
        qd5.Add(New XAttribute("rateText", "1.06"))
        qd5.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd5)

        Dim qd6 As New XElement("row")
        qd6.Add(New XAttribute("projectName", "线管（焊接钢管SC20、薄壁钢管KBG、镀锌钢导管JDG）"))
        qd6.Add(New XAttribute("unitName", "m"))
        qd6.Add(New XAttribute("rateText", "1.03"))
        qd6.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd6)

        Dim qd7 As New XElement("row")
        qd7.Add(New XAttribute("projectName", "镀锌桥架/金属线槽"))
        qd7.Add(New XAttribute("unitName", "m"))
        qd7.Add(New XAttribute("rateText", "1.01"))
        qd7.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd7)

        Dim qd8 As New XElement("row")
        qd8.Add(New XAttribute("projectName", "电伴热带"))
        qd8.Add(New XAttribute("unitName", "m"))
        qd8.Add(New XAttribute("rateText", "1.02"))
        qd8.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd8)

        Dim qd9 As New XElement("row")
        qd9.Add(New XAttribute("projectName", "等电位接地端子箱"))
        qd9.Add(New XAttribute("unitName", "台"))
        qd9.Add(New XAttribute("rateText", ""))
        qd9.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd9)

        Dim qd10 As New XElement("row")
        qd10.Add(New XAttribute("projectName", "桥架支吊架"))
        qd10.Add(New XAttribute("unitName", "kg"))
        qd10.Add(New XAttribute("rateText", ""))
        qd10.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd10)

        Dim qd11 As New XElement("row")
        qd11.Add(New XAttribute("projectName", "线管支吊架"))
        qd11.Add(New XAttribute("unitName", "kg"))
        qd11.Add(New XAttribute("rateText", ""))
        qd11.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd11)

        Dim qd12 As New XElement("row")
        qd12.Add(New XAttribute("projectName", "金属软管"))
        qd12.Add(New XAttribute("unitName", "m"))
        qd12.Add(New XAttribute("rateText", ""))
        qd12.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd12)

        Dim qd13 As New XElement("row")
        qd13.Add(New XAttribute("projectName", "电力电缆终端头（各种规格）"))
        qd13.Add(New XAttribute("unitName", "个"))
        qd13.Add(New XAttribute("rateText", ""))
        qd13.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd13)

        Dim qd14 As New XElement("row")
        qd14.Add(New XAttribute("projectName", "墙体开槽及恢复（各种规格）"))
        qd14.Add(New XAttribute("unitName", "个"))
        qd14.Add(New XAttribute("rateText", ""))
        qd14.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd14)

        Dim qd15 As New XElement("row")
        qd15.Add(New XAttribute("projectName", "接地母线（镀锌扁钢）"))
        qd15.Add(New XAttribute("unitName", "个"))
        qd15.Add(New XAttribute("rateText", ""))
        qd15.Add(New XAttribute("remark", ""))
        qiangDian.Add(qd15)

        xmlSections.Add(qiangDian)

        Dim ruoDian As New XElement("section")
        ruoDian.Add(New XAttribute("title", "弱电工程"))

        Dim ruo0 As New XElement("row")
        ruo0.Add(New XAttribute("projectName", "网线(UTP.CAT6.4p)"))
        ruo0.Add(New XAttribute("unitName", "m"))
        ruo0.Add(New XAttribute("rateText", "1.18"))
        ruo0.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo0)

        Dim ruo1 As New XElement("row")
        ruo1.Add(New XAttribute("projectName", "电话线(四芯电话线、0.5mm铜芯)"))
        ruo1.Add(New XAttribute("unitName", "m"))
        ruo1.Add(New XAttribute("rateText", "1.08"))
        ruo1.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo1)

        Dim ruo2 As New XElement("row")
        ruo2.Add(New XAttribute("projectName", "控制线(RVV)/漏水检测线缆"))
        ruo2.Add(New XAttribute("unitName", "m"))
        ruo2.Add(New XAttribute("rateText", "1.08"))
        ruo2.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo2)

        Dim ruo3 As New XElement("row")
        ruo3.Add(New XAttribute("projectName", "SDI线、DVI线"))
        ruo3.Add(New XAttribute("unitName", "m"))
        ruo3.Add(New XAttribute("rateText", "1.05"))
        ruo3.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo3)

        Dim ruo4 As New XElement("row")
        ruo4.Add(New XAttribute("projectName", "线管（焊接钢管、KBG、JDG）"))
        ruo4.Add(New XAttribute("unitName", "m"))
        ruo4.Add(New XAttribute("rateText", "1.03"))
        ruo4.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo4)

        Dim ruo5 As New XElement("row")
        ruo5.Add(New XAttribute("projectName", "大对数线缆（≤50对）"))
        ruo5.Add(New XAttribute("unitName", "m"))
        ruo5.Add(New XAttribute("rateText", "1.025"))
        ruo5.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo5)

        Dim ruo6 As New XElement("row")
        ruo6.Add(New XAttribute("projectName", "光纤（0芯-36芯（含36芯））"))
        ruo6.Add(New XAttribute("unitName", "m"))
        ruo6.Add(New XAttribute("rateText", "1.02"))
        ruo6.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo6)

        Dim ruo7 As New XElement("row")
        ruo7.Add(New XAttribute("projectName", "镀锌桥架/金属线槽(（宽+高）<=600mm"))
        ruo7.Add(New XAttribute("unitName", "m"))
        ruo7.Add(New XAttribute("rateText", "1.01"))
        ruo7.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo7)

        Dim ruo8 As New XElement("row")
        ruo8.Add(New XAttribute("projectName", "桥架/线管支吊架"))
        ruo8.Add(New XAttribute("unitName", "kg"))
        ruo8.Add(New XAttribute("rateText", ""))
        ruo8.Add(New XAttribute("remark", ""))
        ruoDian.Add(ruo8)

        xmlSections.Add(ruoDian)

        Dim qiTi As New XElement("section")
        qiTi.Add(New XAttribute("title", "气体工程"))

        Dim qt0 As New XElement("row")
        qt0.Add(New XAttribute("projectName", "铝合金小罩/PVC保护管"))
        qt0.Add(New XAttribute("unitName", "m"))
        qt0.Add(New XAttribute("rateText", "1.06"))
        qt0.Add(New XAttribute("remark", ""))
        qiTi.Add(qt0)

        Dim qt1 As New XElement("row")
        qt1.Add(New XAttribute("projectName", "无缝铜管/钢管"))
        qt1.Add(New XAttribute("unitName", "m"))
        qt1.Add(New XAttribute("rateText", "1.03"))
        qt1.Add(New XAttribute("remark", ""))
        qiTi.Add(qt1)

        Dim qt2 As New XElement("row")
        qt2.Add(New XAttribute("projectName", "高强度UPVC管（各种规格）"))
        qt2.Add(New XAttribute("unitName", "m"))
        qt2.Add(New XAttribute("rateText", "1.016"))
        qt2.Add(New XAttribute("remark", ""))
        qiTi.Add(qt2)

        Dim qt3 As New XElement("row")
        qt3.Add(New XAttribute("projectName", "医疗设备带"))
        qt3.Add(New XAttribute("unitName", "m"))
        qt3.Add(New XAttribute("rateText", "1.01"))
        qt3.Add(New XAttribute("remark", ""))
        qiTi.Add(qt3)

        Dim qt4 As New XElement("row")
        qt4.Add(New XAttribute("projectName", "管道支架"))
        qt4.Add(New XAttribute("unitName", "kg"))
        qt4.Add(New XAttribute("rateText", ""))
        qt4.Add(New XAttribute("remark", ""))
        qiTi.Add(qt4)

        Dim qt5 As New XElement("row")
        qt5.Add(New XAttribute("projectName", "防虫网罩"))
        qt5.Add(New XAttribute("unitName", "个"))
        qt5.Add(New XAttribute("rateText", ""))
        qt5.Add(New XAttribute("remark", ""))
        qiTi.Add(qt5)

        xmlSections.Add(qiTi)

        Dim zhuangShi As New XElement("section")
        zhuangShi.Add(New XAttribute("title", "装饰工程"))

        Dim zs0 As New XElement("row")
        zs0.Add(New XAttribute("projectName", "1.0mm厚PVC墙布"))
        zs0.Add(New XAttribute("unitName", "m2"))
        zs0.Add(New XAttribute("rateText", "1.16"))
        zs0.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs0)

        Dim zs1 As New XElement("row")
        zs1.Add(New XAttribute("projectName", "门槛石（20m厚人造石）"))
        zs1.Add(New XAttribute("unitName", "m2"))
        zs1.Add(New XAttribute("rateText", "1.06"))
        zs1.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs1)

        Dim zs2 As New XElement("row")
        zs2.Add(New XAttribute("projectName", "墙面/顶面基层板石膏板"))
        zs2.Add(New XAttribute("unitName", "m2"))
        zs2.Add(New XAttribute("rateText", "1.06"))
        zs2.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs2)

        Dim zs3 As New XElement("row")
        zs3.Add(New XAttribute("projectName", "墙面/顶面50mm厚手工玻镁彩钢板"))
        zs3.Add(New XAttribute("unitName", "m2"))
        zs3.Add(New XAttribute("rateText", "1.12"))
        zs3.Add(New XAttribute("remark", "含采买损耗"))
        zhuangShi.Add(zs3)

        Dim zs4 As New XElement("row")
        zs4.Add(New XAttribute("projectName", "墙面/顶面50mm厚机制玻镁彩钢板"))
        zs4.Add(New XAttribute("unitName", "m2"))
        zs4.Add(New XAttribute("rateText", "1.1"))
        zs4.Add(New XAttribute("remark", "含采买损耗"))
        zhuangShi.Add(zs4)

        Dim zs5 As New XElement("row")
        zs5.Add(New XAttribute("projectName", "75型墙面轻钢龙骨"))
        zs5.Add(New XAttribute("unitName", "m2"))
        zs5.Add(New XAttribute("rateText", "1.03"))
        zs5.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs5)

        Dim zs6 As New XElement("row")
        zs6.Add(New XAttribute("projectName", "60系列上人型吊顶轻钢龙骨"))
        zs6.Add(New XAttribute("unitName", "m2"))
        zs6.Add(New XAttribute("rateText", "1.06"))
        zs6.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs6)

        Dim zs7 As New XElement("row")
        zs7.Add(New XAttribute("projectName", "顶面铝合金扣板/顶面高晶板（50系列吊顶轻钢龙骨+配套三角龙骨）"))
        zs7.Add(New XAttribute("unitName", "m2"))
        zs7.Add(New XAttribute("rateText", "1.05"))
        zs7.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs7)

        Dim zs8 As New XElement("row")
        zs8.Add(New XAttribute("projectName", "墙面/顶面硅酸钙板"))
        zs8.Add(New XAttribute("unitName", "m2"))
        zs8.Add(New XAttribute("rateText", "1.08"))
        zs8.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs8)

        Dim zs9 As New XElement("row")
        zs9.Add(New XAttribute("projectName", "成品医用电解钢板/三方框/电解钢板窗台板"))
        zs9.Add(New XAttribute("unitName", "m2"))
        zs9.Add(New XAttribute("rateText", "1.02"))
        zs9.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs9)

        Dim zs10 As New XElement("row")
        zs10.Add(New XAttribute("projectName", "瓷砖窗台板/大理石窗台板"))
        zs10.Add(New XAttribute("unitName", "m2"))
        zs10.Add(New XAttribute("rateText", "1.05"))
        zs10.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs10)

        Dim zs11 As New XElement("row")
        zs11.Add(New XAttribute("projectName", "模块化电解钢板"))
        zs11.Add(New XAttribute("unitName", "m2"))
        ' "1" is stored as written; nothing pads it to match the other rates, such as "1.03".
        zs11.Add(New XAttribute("rateText", "1"))
        zs11.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs11)

        Dim zs12 As New XElement("row")
        zs12.Add(New XAttribute("projectName", "不锈钢防撞带/防撞护角"))
        zs12.Add(New XAttribute("unitName", "m"))
        zs12.Add(New XAttribute("rateText", "1.06"))
        zs12.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs12)

        Dim zs13 As New XElement("row")
        zs13.Add(New XAttribute("projectName", "304不锈钢板地板"))
        zs13.Add(New XAttribute("unitName", "m2"))
        zs13.Add(New XAttribute("rateText", "1.05"))
        zs13.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs13)

        Dim zs14 As New XElement("row")
        zs14.Add(New XAttribute("projectName", "墙面医用不锈钢板"))
        zs14.Add(New XAttribute("unitName", "m2"))
        zs14.Add(New XAttribute("rateText", "1.02"))
        zs14.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs14)

        Dim zs15 As New XElement("row")
        zs15.Add(New XAttribute("projectName", "天地墙硫酸钡水泥（各种厚度）"))
        zs15.Add(New XAttribute("unitName", "m2"))
        zs15.Add(New XAttribute("rateText", "1"))
        zs15.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs15)

        Dim zs16 As New XElement("row")
        zs16.Add(New XAttribute("projectName", "墙面吸音复合板（带岩棉）"))
        zs16.Add(New XAttribute("unitName", "m2"))
        zs16.Add(New XAttribute("rateText", "1.06"))
        zs16.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs16)

        Dim zs17 As New XElement("row")
        zs17.Add(New XAttribute("projectName", "瓷砖踢脚线"))
        zs17.Add(New XAttribute("unitName", "m2"))
        zs17.Add(New XAttribute("rateText", "1.04"))
        zs17.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs17)

        Dim zs18 As New XElement("row")
        zs18.Add(New XAttribute("projectName", "防滑地砖/墙面瓷砖（墙地对缝）"))
        zs18.Add(New XAttribute("unitName", "m2"))
        ' Because rates are plain text, a value may carry words after the number; this one reaches
        ' callers exactly as written.
        zs18.Add(New XAttribute("rateText", "1.03+排版损耗"))
        zs18.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs18)

        Dim zs19 As New XElement("row")
        zs19.Add(New XAttribute("projectName", "环氧树脂地面"))
        zs19.Add(New XAttribute("unitName", "m2"))
        zs19.Add(New XAttribute("rateText", "1.03"))
        zs19.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs19)

        Dim zs20 As New XElement("row")
        zs20.Add(New XAttribute("projectName", "地面/墙面聚合物水泥基/聚氨酯防水涂料"))
        zs20.Add(New XAttribute("unitName", "m2"))
        zs20.Add(New XAttribute("rateText", "1.03"))
        zs20.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs20)

        Dim zs21 As New XElement("row")
        zs21.Add(New XAttribute("projectName", "墙面/顶面镀锌方管龙骨"))
        zs21.Add(New XAttribute("unitName", "m2"))
        zs21.Add(New XAttribute("rateText", "1.03"))
        zs21.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs21)

        Dim zs22 As New XElement("row")
        zs22.Add(New XAttribute("projectName", "墙面/顶面乳胶漆"))
        zs22.Add(New XAttribute("unitName", "m2"))
        zs22.Add(New XAttribute("rateText", "1.03"))
        zs22.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs22)

        Dim zs23 As New XElement("row")
        zs23.Add(New XAttribute("projectName", "成品圆弧角铝"))
        zs23.Add(New XAttribute("unitName", "m2"))
        zs23.Add(New XAttribute("rateText", "1.03"))
        zs23.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs23)

        Dim zs24 As New XElement("row")
        zs24.Add(New XAttribute("projectName", "成品收口条/压条"))
        zs24.Add(New XAttribute("unitName", "m2"))
        zs24.Add(New XAttribute("rateText", "1.03"))
        zs24.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs24)

        Dim zs25 As New XElement("row")
        zs25.Add(New XAttribute("projectName", "窗帘盒"))
        zs25.Add(New XAttribute("unitName", "m"))
        ' Values are not range-checked anywhere in this class, so a rate text below 1 is stored
        ' and returned like any other.
        zs25.Add(New XAttribute("rateText", "0.55"))
        zs25.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs25)

        Dim zs26 As New XElement("row")
        zs26.Add(New XAttribute("projectName", "同透PVC卷材地板（含踢脚线）"))
        zs26.Add(New XAttribute("unitName", "m2"))
        zs26.Add(New XAttribute("rateText", "1.13"))
        zs26.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs26)

        Dim zs27 As New XElement("row")
        zs27.Add(New XAttribute("projectName", "墙面、顶面防辐射铅板（各种规格）"))
        zs27.Add(New XAttribute("unitName", "m2"))
        zs27.Add(New XAttribute("rateText", "1.1"))
        zs27.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs27)

        Dim zs28 As New XElement("row")
        zs28.Add(New XAttribute("projectName", "6mm厚墙面（顶面）无机预涂板"))
        zs28.Add(New XAttribute("unitName", "m2"))
        ' Extra wording in brackets after the number is kept as part of the rate text; nothing
        ' splits it out.
        zs28.Add(New XAttribute("rateText", "1.1（品牌定尺下单损耗1.05）"))
        zs28.Add(New XAttribute("remark", ""))
        zhuangShi.Add(zs28)

        xmlSections.Add(zhuangShi)

        Dim tujian As New XElement("section")
        tujian.Add(New XAttribute("title", "土建工程"))

        Dim tj0 As New XElement("row")
        tj0.Add(New XAttribute("projectName", "排水沟、截水沟（基层+防水+结合层+瓷砖）"))
        tj0.Add(New XAttribute("unitName", "m2"))
        tj0.Add(New XAttribute("rateText", "1.03"))
        tj0.Add(New XAttribute("remark", ""))
        tujian.Add(tj0)

        xmlSections.Add(tujian)

        Dim yishizhuangpei As New XElement("section")
        yishizhuangpei.Add(New XAttribute("title", "装配式手术室"))

        Dim sc0 As New XElement("row")
        sc0.Add(New XAttribute("projectName", "手术室三方框（龙骨+基层板+电解钢板）"))
        sc0.Add(New XAttribute("unitName", "m2"))
        sc0.Add(New XAttribute("rateText", "1.02"))
        sc0.Add(New XAttribute("remark", ""))
        yishizhuangpei.Add(sc0)

        Dim sc1 As New XElement("row")
        sc1.Add(New XAttribute("projectName", "手术室器具保温（防水石膏板）"))
        sc1.Add(New XAttribute("unitName", "m2"))
        sc1.Add(New XAttribute("rateText", "1.06"))
        sc1.Add(New XAttribute("remark", ""))
        yishizhuangpei.Add(sc1)

        xmlSections.Add(yishizhuangpei)

        ' Converts the tree into objects. GetAttributeValue trims each value and turns a missing
        ' attribute into an empty string, so no field is Nothing.
        Dim sections As New List(Of MaterialLossRateSection)()
        For Each sectionElement In xmlSections.Elements("section")
            Dim section As New MaterialLossRateSection() With {
                .Title = GetAttributeValue(sectionElement, "title")
            }

            For Each rowElement In sectionElement.Elements("row")
                section.Rows.Add(New MaterialLossRateRow() With {
                    .ProjectName = GetAttributeValue(rowElement, "projectName"),
                    .UnitName = GetAttributeValue(rowElement, "unitName"),
                    .RateText = GetAttributeValue(rowElement, "rateText"),
                    .Remark = GetAttributeValue(rowElement, "remark")
                })
            Next

            sections.Add(section)
        Next

        ' Every default row has a non-empty title and project name, so normalization keeps all of
        ' them and returns fresh copies in the same order.
        Return NormalizeSections(sections)
    End Function

    ''' <summary>
    ''' Normalizes first and then throws if nothing survives, so an empty import cannot wipe the
    ''' stored table. Nothing, an empty list, or sections whose rows all lack a project name all
    ''' fail before the database is opened. Database errors are not caught here and reach the
    ''' caller. A save that fails before commit leaves the previous table in place.
    ''' </summary>
    Public Shared Sub SaveImportedSections(sections As IEnumerable(Of MaterialLossRateSection))
        Dim normalized = NormalizeSections(sections)
        If normalized.Count = 0 Then
            Throw New ArgumentException("导入数据不能为空。", NameOf(sections))
        End If

        SaveImportedSectionsToSqlite(normalized)
    End Sub

    ''' <summary>
    ''' Produces a cleaned copy without changing the input. For example, a section titled "  X "
    ''' holding a Nothing row, a row with ProjectName " " and a row with ProjectName "A" and
    ''' UnitName Nothing becomes section "X" with one row "A" whose UnitName is "". Duplicate titles
    ''' and duplicate project names are kept, and the input order is preserved.
    ''' </summary>
    Private Shared Function NormalizeSections(sections As IEnumerable(Of MaterialLossRateSection)) As List(Of MaterialLossRateSection)
        Dim result As New List(Of MaterialLossRateSection)()
        ' Returns an empty list, never Nothing, so callers can read Count directly.
        ' SaveImportedSections turns this case into an exception.
        If sections Is Nothing Then
            Return result
        End If

        For Each sourceSection In sections
            If sourceSection Is Nothing Then
                Continue For
            End If

            ' If(..., "") replaces a Nothing title before Trim, which would otherwise throw. A
            ' title of only spaces trims to "" and drops the whole section, rows included.
            Dim title = If(sourceSection.Title, "").Trim()
            If title.Length = 0 Then
                Continue For
            End If

            ' A new section object is built, so the caller's section keeps its untrimmed values.
            Dim normalizedSection As New MaterialLossRateSection() With {
                .Title = title
            }

            ' A section whose Rows is Nothing counts as having no rows and is dropped by the count
            ' check below.
            If sourceSection.Rows IsNot Nothing Then
                For Each sourceRow In sourceSection.Rows
                    If sourceRow Is Nothing Then
                        Continue For
                    End If

                    ' The project name is the only field that decides whether a row survives.
                    ' Unit, rate and remark may all be empty.
                    Dim projectName = If(sourceRow.ProjectName, "").Trim()
                    If projectName.Length = 0 Then
                        Continue For
                    End If

                    normalizedSection.Rows.Add(New MaterialLossRateRow() With {
                        .ProjectName = projectName,
                        .UnitName = If(sourceRow.UnitName, "").Trim(),
                        .RateText = If(sourceRow.RateText, "").Trim(),
                        .Remark = If(sourceRow.Remark, "").Trim()
                    })
                Next
            End If

            ' A section is added only if at least one row survived, so every section in the result
            ' has a title and one or more rows.
            If normalizedSection.Rows.Count > 0 Then
                result.Add(normalizedSection)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Tries SQLite first and swallows any error there, so a missing or broken database falls
    ''' through to the legacy XML file. When that file yields data and SQLite was read without an
    ''' error, the data is copied into SQLite.
    ''' A failed copy is also swallowed, and the XML sections are still returned. The XML file is
    ''' left in place, so each later call rereads and retries the copy until SQLite holds rows of
    ''' its own.
    ''' </summary>
    Private Shared Function LoadImportedSections() As List(Of MaterialLossRateSection)
        ' Separates "SQLite threw" from "SQLite was read and held nothing". Only the second case
        ' lets the legacy data be copied in below.
        Dim sqliteReadFailed = False
        Try
            Dim sqliteSections = LoadImportedSectionsFromSqlite()
            ' Reaching the legacy path needs either an exception or no usable sections. A table
            ' holding only blank titles or empty sections counts as no usable sections.
            If sqliteSections IsNot Nothing AndAlso sqliteSections.Count > 0 Then
                Return sqliteSections
            End If
        Catch
            sqliteReadFailed = True
        End Try

        ' The loader returns Nothing for a missing, unreadable or empty file. NormalizeSections
        ' turns that into an empty list, which the Count test below catches.
        Dim legacySections = NormalizeSections(LoadImportedSectionsFromLegacyXml())
        If legacySections Is Nothing OrElse legacySections.Count = 0 Then
            ' Nothing sends GetSections to the built-in defaults.
            Return Nothing
        End If

        Try
            ' Replaces the whole stored table with the legacy data. This runs only when SQLite was
            ' read without error and was empty, so a table that failed to read is left untouched.
            If Not sqliteReadFailed Then
                ' The sections passed in are the ones returned below, so what was just copied
                ' matches what the caller sees.
                SaveImportedSectionsToSqlite(legacySections)
            End If
        Catch
        End Try

        ' These sections have been through NormalizeSections, like every other save.
        Return legacySections
    End Function

    ''' <summary>
    ''' Reads the legacy file's root-level "section" elements and their "row" children into objects.
    ''' It returns Nothing, rather than an empty list, when the file is missing, cannot be parsed,
    ''' or has no section with both a title and rows.
    ''' </summary>
    Private Shared Function LoadImportedSectionsFromLegacyXml() As List(Of MaterialLossRateSection)
        Dim filePath = GetLegacyDataFilePath()
        ' Checking first keeps the usual no-file case off the exception path.
        If Not File.Exists(filePath) Then
            Return Nothing
        End If

        ' Any load or parse error, including a document whose Root is Nothing, is caught and
        ' reported as Nothing, so a corrupt file behaves like a missing one.
        Try
            Dim xmlDocument = XDocument.Load(filePath)
            Dim sections As New List(Of MaterialLossRateSection)()

            ' Only direct children of the root named "section" are read; other elements are
            ' ignored.
            For Each sectionElement In xmlDocument.Root.Elements("section")
                Dim section As New MaterialLossRateSection() With {
                    .Title = GetAttributeValue(sectionElement, "title")
                }

                For Each rowElement In sectionElement.Elements("row")
                    section.Rows.Add(New MaterialLossRateRow() With {
                        .ProjectName = GetAttributeValue(rowElement, "projectName"),
                        .UnitName = GetAttributeValue(rowElement, "unitName"),
                        .RateText = GetAttributeValue(rowElement, "rateText"),
                        .Remark = GetAttributeValue(rowElement, "remark")
                    })
                Next

                ' The title here is already trimmed by GetAttributeValue. Rows are counted before
                ' the project-name check, so a section whose rows all lack names passes here and
                ' is removed later by NormalizeSections.
                If Not String.IsNullOrWhiteSpace(section.Title) AndAlso section.Rows.Count > 0 Then
                    sections.Add(section)
                End If
            Next

            If sections.Count = 0 Then
                Return Nothing
            End If

            Return sections
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads sections and then rows over one connection. Sections are ordered by sort_order, then
    ''' id. Rows are appended to their section in order of sort_order within each section_id, so
    ''' each section's rows come back in saved order. Rows whose section_id matches no section are
    ''' skipped. Sections with a blank title or no rows are removed. Connection or query errors are
    ''' not caught here and reach LoadImportedSections.
    ''' </summary>
    Private Shared Function LoadImportedSectionsFromSqlite() As List(Of MaterialLossRateSection)
        Dim result As New List(Of MaterialLossRateSection)()
        ' Maps each database id to the same object that goes into result, so rows added through
        ' the map show up in result without a second pass.
        Dim sectionMap As New Dictionary(Of Long, MaterialLossRateSection)()

        Using connection = AppDataSqliteDatabase.OpenConnection()
            Using command As New SQLiteCommand("SELECT id, title FROM material_loss_rate_sections ORDER BY sort_order, id;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim sectionId = reader.GetInt64(0)
                        Dim section As New MaterialLossRateSection() With {
                            .Title = If(reader.IsDBNull(1), "", reader.GetString(1).Trim())
                        }
                        ' Assigning by key rather than calling Add means a repeated id would
                        ' replace the mapped object instead of throwing.
                        sectionMap(sectionId) = section
                        result.Add(section)
                    End While
                End Using
            End Using

            ' With no section rows there is nothing to attach rows to, so the row query is
            ' skipped.
            If result.Count = 0 Then
                Return Nothing
            End If

            ' The first reader and command are disposed before this runs, so the second query
            ' reuses the same open connection.
            Using command As New SQLiteCommand("SELECT section_id, project_name, unit_name, rate_text, remark FROM material_loss_rate_rows ORDER BY section_id, sort_order, id;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim sectionId = reader.GetInt64(0)
                        ' A row whose section_id has no matching section is dropped.
                        If sectionMap.ContainsKey(sectionId) Then
                            ' NULL columns become "" and text is trimmed, so read rows take the
                            ' same shape as normalized ones. A NULL project name is not filtered
                            ' out here.
                            sectionMap(sectionId).Rows.Add(New MaterialLossRateRow() With {
                                .ProjectName = If(reader.IsDBNull(1), "", reader.GetString(1).Trim()),
                                .UnitName = If(reader.IsDBNull(2), "", reader.GetString(2).Trim()),
                                .RateText = If(reader.IsDBNull(3), "", reader.GetString(3).Trim()),
                                .Remark = If(reader.IsDBNull(4), "", reader.GetString(4).Trim())
                            })
                        End If
                    End While
                End Using
            End Using
        End Using

        ' Example: section id 1 with two rows and section id 2 with none return only section 1. A
        ' section titled "   " is dropped even if it has rows.
        result = result.Where(Function(section) _
            Not String.IsNullOrWhiteSpace(section.Title) AndAlso
            section.Rows.Count > 0).ToList()

        ' Nothing, not an empty list, tells the caller to try the legacy file.
        If result.Count = 0 Then
            Return Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Replaces the whole stored table in one transaction. It clears both tables, inserts each
    ''' section, takes its new id, then inserts that section's rows under the id. If any step
    ''' throws, Commit is never reached and disposing the transaction rolls everything back, so the
    ''' old table stays. Callers pass normalized lists, but Nothing fields are still stored as "".
    ''' </summary>
    Private Shared Sub SaveImportedSectionsToSqlite(sections As List(Of MaterialLossRateSection))
        Using connection = AppDataSqliteDatabase.OpenConnection()
            Using transaction = connection.BeginTransaction()
                ' Rows are deleted first, before the sections their section_id refers to.
                Using deleteRows As New SQLiteCommand("DELETE FROM material_loss_rate_rows;", connection, transaction)
                    deleteRows.ExecuteNonQuery()
                End Using

                Using deleteSections As New SQLiteCommand("DELETE FROM material_loss_rate_sections;", connection, transaction)
                    deleteSections.ExecuteNonQuery()
                End Using

                ' The trailing SELECT returns the id SQLite just assigned, so ExecuteScalar yields
                ' the new section's id without a second round trip.
                Using insertSection As New SQLiteCommand("INSERT INTO material_loss_rate_sections(sort_order, title) VALUES (@sortOrder, @title); SELECT last_insert_rowid();", connection, transaction)
                    Using insertRow As New SQLiteCommand("INSERT INTO material_loss_rate_rows(section_id, sort_order, project_name, unit_name, rate_text, remark) VALUES (@sectionId, @sortOrder, @projectName, @unitName, @rateText, @remark);", connection, transaction)
                        ' Parameters are added once, with their types, and only their values
                        ' change on each pass, so both commands are reused for every section and
                        ' row.
                        insertSection.Parameters.Add("@sortOrder", Data.DbType.Int32)
                        insertSection.Parameters.Add("@title", Data.DbType.String)
                        insertRow.Parameters.Add("@sectionId", Data.DbType.Int64)
                        insertRow.Parameters.Add("@sortOrder", Data.DbType.Int32)
                        insertRow.Parameters.Add("@projectName", Data.DbType.String)
                        insertRow.Parameters.Add("@unitName", Data.DbType.String)
                        insertRow.Parameters.Add("@rateText", Data.DbType.String)
                        insertRow.Parameters.Add("@remark", Data.DbType.String)

                        For sectionIndex = 0 To sections.Count - 1
                            Dim section = sections(sectionIndex)
                            ' sort_order is the zero-based list position. The third section gets
                            ' 2, so reading back by sort_order restores the list order.
                            insertSection.Parameters("@sortOrder").Value = sectionIndex
                            insertSection.Parameters("@title").Value = If(section.Title, "")
                            ' ExecuteScalar returns a boxed value; Convert with the invariant
                            ' culture turns it into the Long that rows need for section_id.
                            Dim sectionId = Convert.ToInt64(insertSection.ExecuteScalar(), CultureInfo.InvariantCulture)

                            For rowIndex = 0 To section.Rows.Count - 1
                                Dim row = section.Rows(rowIndex)
                                insertRow.Parameters("@sectionId").Value = sectionId
                                ' Row sort_order restarts at 0 in every section. The read query
                                ' orders by section_id before sort_order, so rows from different
                                ' sections never mix.
                                insertRow.Parameters("@sortOrder").Value = rowIndex
                                ' Empty strings are stored instead of NULL. The read side also
                                ' maps NULL to "", so both give the same result.
                                insertRow.Parameters("@projectName").Value = If(row.ProjectName, "")
                                insertRow.Parameters("@unitName").Value = If(row.UnitName, "")
                                insertRow.Parameters("@rateText").Value = If(row.RateText, "")
                                insertRow.Parameters("@remark").Value = If(row.Remark, "")
                                insertRow.ExecuteNonQuery()
                            Next
                        Next
                    End Using
                End Using

                ' Commit runs only after every insert has succeeded; until then other connections
                ' still see the previous table.
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The legacy file has a fixed name and sits in the same data folder that AppDataSqliteDatabase
    ''' reports.
    ''' </summary>
    Private Shared Function GetLegacyDataFilePath() As String
        Return Path.Combine(AppDataSqliteDatabase.GetDataFolderPath(), "MaterialLossRateData.xml")
    End Function

    ''' <summary>
    ''' Returns the trimmed attribute text, or "" when the element or the attribute is missing. For
    ''' example, rateText=" 1.03 " gives "1.03", and a row with no remark attribute gives "". The
    ''' result is never Nothing, which the loaders depend on when they build rows.
    ''' </summary>
    Private Shared Function GetAttributeValue(element As XElement, attributeName As String) As String
        If element Is Nothing Then
            Return ""
        End If

        Dim attribute = element.Attribute(attributeName)
        If attribute Is Nothing Then
            Return ""
        End If

        Return If(attribute.Value, "").Trim()
    End Function

End Class
End Namespace
