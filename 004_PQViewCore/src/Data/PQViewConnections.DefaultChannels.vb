Imports PQView.Common

Namespace Data
    Partial Public Class PQViewConnections
        Implements IDisposable

#Region " Functions "

        ''' <summary>
        ''' Builds the shared channel catalogue once per process and keeps it in s_DefaultChannels
        ''' for every instance of the class. Each entry is Channel(id, name, description, rank,
        ''' parentID); the statistics loop at the end reads the fields in that order. Voltage,
        ''' current and power entries are added first, then temperature and energy, and then one
        ''' statistics copy of every entry.
        ''' </summary>
        Protected Shared Sub GetDefaultChannels()
            ' The list is rebuilt when it is Nothing or empty. A list that already holds entries
            ' is left as it is, whatever those entries are. A caller that clears the list gets the
            ' full catalogue back on the next call, statistics copies included.
            If s_DefaultChannels Is Nothing OrElse s_DefaultChannels.Count = 0 Then
                ' A new list is assigned instead of filling the old one. Code that still holds a
                ' reference to an earlier, empty list object will not see these channels.
                s_DefaultChannels = New List(Of Channel)
                ' A parentID of 0 marks a root, and the statistics loop keeps 0 for roots. The
                ' roots are multiples of 4096: V 4096 (&H1000), I 8192 (&H2000), Power 12288
                ' (&H3000), Temperature 16384 (&H4000) and Energy 20480 (&H5000). A root's rank
                ' equals ID / 4096, so 8192 / 4096 = 2. Roots 4096 apart leave room for 4096 / 16
                ' = 256 groups of 16 IDs under each.
                s_DefaultChannels.Add(New Channel(4096, "V", "Voltage (Volts))", 1, 0))
                ' Group IDs step by 16 above their root, and most groups have rank = (group ID -
                ' root ID) / 16. Here 4112 - 4096 = 16 and 16 / 16 = 1. In hex this is &H1010,
                ' which leaves the low 4 bits free for a phase code.
                s_DefaultChannels.Add(New Channel(4112, "V Waveform", "Voltage Waveform", 1, 4096))
                ' A per-phase child's ID is the group ID plus its rank. The rank codes are A 1, B
                ' 2, C 3, AB 4, BC 5, CA 6, N 7, R 8, Net 9, All 10, Avg LN 11 and Avg LL 12, so
                ' 4112 + 1 = 4113. The largest code, 12, stays below the next group 16 higher.
                s_DefaultChannels.Add(New Channel(4113, "V Waveform A", "Phase A Voltage Waveform", 1, 4112))
                ' Phase B takes code 2, so its ID is 4112 + 2 = 4114 and its parentID points back
                ' to the waveform group added just above. The statistics loop later turns this
                ' entry into 268435456 + 4114 = 268439570, with parent 268439568.
                s_DefaultChannels.Add(New Channel(4114, "V Waveform B", "Phase B Voltage Waveform", 2, 4112))
                ' Phase C is 4112 + 3 = 4115, which is the last single-phase code before the
                ' line-to-line codes begin.
                s_DefaultChannels.Add(New Channel(4115, "V Waveform C", "Phase C Voltage Waveform", 3, 4112))
                ' AB is the first line-to-line code, so it sits at 4112 + 4 = 4116. BC and CA fill
                ' 4117 and 4118 in the same way.
                s_DefaultChannels.Add(New Channel(4116, "V Waveform AB", "Phase AB Voltage Waveform", 4, 4112))
                ' BC keeps rank 5, giving 4112 + 5 = 4117. Its rank matches the rank of the BC
                ' entry in every other voltage group that lists BC.
                s_DefaultChannels.Add(New Channel(4117, "V Waveform BC", "Phase BC Voltage Waveform", 5, 4112))
                ' CA is 4112 + 6 = 4118, which closes the run of line-to-line entries for the
                ' waveform group.
                s_DefaultChannels.Add(New Channel(4118, "V Waveform CA", "Phase CA Voltage Waveform", 6, 4112))
                ' Neutral takes code 7, so 4112 + 7 = 4119. Residual and Net follow at 4120 and
                ' 4121 with codes 8 and 9.
                s_DefaultChannels.Add(New Channel(4119, "V Waveform N", "Neutral Voltage Waveform", 7, 4112))
                ' Residual is 4112 + 8 = 4120. Its low 4 bits, 8, are the rank, so the group ID
                ' can be recovered by clearing those bits.
                s_DefaultChannels.Add(New Channel(4120, "V Waveform R", "Residual Voltage Waveform", 8, 4112))
                ' Net is 4112 + 9 = 4121. Within this group the entries are added in rising rank,
                ' so list order and ID order agree here.
                s_DefaultChannels.Add(New Channel(4121, "V Waveform Net", "Net Voltage Waveform", 9, 4112))
                ' This group has no All entry (rank 10), so 4122 is not used. Avg LN lands at 4112
                ' + 11 = 4123, and Avg LL follows at 4124.
                s_DefaultChannels.Add(New Channel(4123, "V Waveform Avg LN", "Avg LN Voltage Waveform", 11, 4112))
                ' Avg LL is 4112 + 12 = 4124, the highest child in the group. IDs 4125 to 4127
                ' stay unused because the next group begins at 4128. Its statistics copy becomes
                ' 268439580.
                s_DefaultChannels.Add(New Channel(4124, "V Waveform Avg LL", "Avg LL Voltage Waveform", 12, 4112))
                ' 4128 - 4096 = 32, and 32 / 16 = 2, which matches rank 2. The children run from
                ' 4129 (A) to 4140 (Avg LL).
                s_DefaultChannels.Add(New Channel(4128, "V Spectrum", "Voltage Spectrum", 2, 4096))
                ' The spectrum children follow the waveform layout exactly: A is 4128 + 1 = 4129,
                ' and each child's parentID is the spectrum group 4128.
                s_DefaultChannels.Add(New Channel(4129, "V Spectrum A", "Phase A Voltage Spectrum", 1, 4128))
                ' Phase B is 4128 + 2 = 4130. Subtracting the rank from the ID always returns this
                ' group's ID, 4128.
                s_DefaultChannels.Add(New Channel(4130, "V Spectrum B", "Phase B Voltage Spectrum", 2, 4128))
                ' Phase C is 4128 + 3 = 4131.
                s_DefaultChannels.Add(New Channel(4131, "V Spectrum C", "Phase C Voltage Spectrum", 3, 4128))
                ' AB is 4128 + 4 = 4132. The line-to-line codes 4 to 6 fill 4132 to 4134.
                s_DefaultChannels.Add(New Channel(4132, "V Spectrum AB", "Phase AB Voltage Spectrum", 4, 4128))
                ' BC is 4128 + 5 = 4133.
                s_DefaultChannels.Add(New Channel(4133, "V Spectrum BC", "Phase BC Voltage Spectrum", 5, 4128))
                ' CA is 4128 + 6 = 4134.
                s_DefaultChannels.Add(New Channel(4134, "V Spectrum CA", "Phase CA Voltage Spectrum", 6, 4128))
                ' Neutral is 4128 + 7 = 4135.
                s_DefaultChannels.Add(New Channel(4135, "V Spectrum N", "Neutral Voltage Spectrum", 7, 4128))
                ' Residual is 4128 + 8 = 4136.
                s_DefaultChannels.Add(New Channel(4136, "V Spectrum R", "Residual Voltage Spectrum", 8, 4128))
                ' Net is 4128 + 9 = 4137. There is no All entry, so 4138 is skipped and Avg LN
                ' comes next at 4139.
                s_DefaultChannels.Add(New Channel(4137, "V Spectrum Net", "Net Voltage Spectrum", 9, 4128))
                ' Avg LN uses code 11, so 4128 + 11 = 4139, leaving one unused ID between it and
                ' Net.
                s_DefaultChannels.Add(New Channel(4139, "V Spectrum Avg LN", "Avg LN Voltage Spectrum", 11, 4128))
                ' Avg LL is 4128 + 12 = 4140. The statistics loop gives it 268435456 + 4140 =
                ' 268439596.
                s_DefaultChannels.Add(New Channel(4140, "V Spectrum Avg LL", "Avg LL Voltage Spectrum", 12, 4128))
                ' 4144 - 4096 = 48, and 48 / 16 = 3, giving rank 3. Phase C is 4144 + 3 = 4147.
                s_DefaultChannels.Add(New Channel(4144, "V Peak", "Peak Voltage", 3, 4096))
                ' Peak A is 4144 + 1 = 4145, with parentID 4144 from the peak group above.
                s_DefaultChannels.Add(New Channel(4145, "V Peak A", "Phase A Peak Voltage", 1, 4144))
                ' Peak B is 4144 + 2 = 4146.
                s_DefaultChannels.Add(New Channel(4146, "V Peak B", "Phase B Peak Voltage", 2, 4144))
                s_DefaultChannels.Add(New Channel(4147, "V Peak C", "Phase C Peak Voltage", 3, 4144))
                ' Peak AB is 4144 + 4 = 4148.
                s_DefaultChannels.Add(New Channel(4148, "V Peak AB", "Phase AB Peak Voltage", 4, 4144))
                ' Peak BC is 4144 + 5 = 4149.
                s_DefaultChannels.Add(New Channel(4149, "V Peak BC", "Phase BC Peak Voltage", 5, 4144))
                ' Peak CA is 4144 + 6 = 4150.
                s_DefaultChannels.Add(New Channel(4150, "V Peak CA", "Phase CA Peak Voltage", 6, 4144))
                ' Peak N is 4144 + 7 = 4151.
                s_DefaultChannels.Add(New Channel(4151, "V Peak N", "Neutral Peak Voltage", 7, 4144))
                ' Peak R is 4144 + 8 = 4152.
                s_DefaultChannels.Add(New Channel(4152, "V Peak R", "Residual Peak Voltage", 8, 4144))
                ' Net is 4144 + 9 = 4153. No All entry exists, so 4154 stays empty and Avg LN
                ' moves to 4155.
                s_DefaultChannels.Add(New Channel(4153, "V Peak Net", "Net Peak Voltage", 9, 4144))
                ' Avg LN is 4144 + 11 = 4155.
                s_DefaultChannels.Add(New Channel(4155, "V Peak Avg LN", "Avg LN Peak Voltage", 11, 4144))
                ' Avg LL is 4144 + 12 = 4156, the last peak child. The next group starts 16 above
                ' the peak group, at 4160.
                s_DefaultChannels.Add(New Channel(4156, "V Peak Avg LL", "Avg LL Peak Voltage", 12, 4144))
                ' 4160 - 4096 = 64, and 64 / 16 = 4, giving rank 4. Avg LN is 4160 + 11 = 4171.
                s_DefaultChannels.Add(New Channel(4160, "V RMS", "RMS Voltage", 4, 4096))
                ' RMS A is 4160 + 1 = 4161. Its statistics copy becomes 268435456 + 4161 =
                ' 268439617, and its parent becomes 268439616.
                s_DefaultChannels.Add(New Channel(4161, "V RMS A", "Phase A RMS Voltage", 1, 4160))
                ' RMS B is 4160 + 2 = 4162.
                s_DefaultChannels.Add(New Channel(4162, "V RMS B", "Phase B RMS Voltage", 2, 4160))
                s_DefaultChannels.Add(New Channel(4163, "V RMS C", "Phase C RMS Voltage", 3, 4160))
                ' RMS AB is 4160 + 4 = 4164.
                s_DefaultChannels.Add(New Channel(4164, "V RMS AB", "Phase AB RMS Voltage", 4, 4160))
                ' RMS BC is 4160 + 5 = 4165.
                s_DefaultChannels.Add(New Channel(4165, "V RMS BC", "Phase BC RMS Voltage", 5, 4160))
                s_DefaultChannels.Add(New Channel(4166, "V RMS CA", "Phase CA RMS Voltage", 6, 4160))
                ' RMS N is 4160 + 7 = 4167.
                s_DefaultChannels.Add(New Channel(4167, "V RMS N", "Neutral RMS Voltage", 7, 4160))
                s_DefaultChannels.Add(New Channel(4168, "V RMS R", "Residual RMS Voltage", 8, 4160))
                ' Net is 4160 + 9 = 4169. The All code 10 is absent, so 4170 is unused.
                s_DefaultChannels.Add(New Channel(4169, "V RMS Net", "Net RMS Voltage", 9, 4160))
                ' Avg LN is 4160 + 11 = 4171.
                s_DefaultChannels.Add(New Channel(4171, "V RMS Avg LN", "Avg LN RMS Voltage", 11, 4160))
                ' Avg LL is 4160 + 12 = 4172, leaving 4173 to 4175 free before the harmonic RMS
                ' group.
                s_DefaultChannels.Add(New Channel(4172, "V RMS Avg LL", "Avg LL RMS Voltage", 12, 4160))
                ' 4176 - 4096 = 80, and 80 / 16 = 5, giving rank 5. N is 4176 + 7 = 4183.
                s_DefaultChannels.Add(New Channel(4176, "V HRMS", "Harmonic RMS Voltage", 5, 4096))
                ' HRMS A is 4176 + 1 = 4177, parented to 4176.
                s_DefaultChannels.Add(New Channel(4177, "V HRMS A", "Phase A Harmonic RMS Voltage", 1, 4176))
                ' HRMS B is 4176 + 2 = 4178.
                s_DefaultChannels.Add(New Channel(4178, "V HRMS B", "Phase B Harmonic RMS Voltage", 2, 4176))
                s_DefaultChannels.Add(New Channel(4179, "V HRMS C", "Phase C Harmonic RMS Voltage", 3, 4176))
                ' HRMS AB is 4176 + 4 = 4180.
                s_DefaultChannels.Add(New Channel(4180, "V HRMS AB", "Phase AB Harmonic RMS Voltage", 4, 4176))
                s_DefaultChannels.Add(New Channel(4181, "V HRMS BC", "Phase BC Harmonic RMS Voltage", 5, 4176))
                ' HRMS CA is 4176 + 6 = 4182.
                s_DefaultChannels.Add(New Channel(4182, "V HRMS CA", "Phase CA Harmonic RMS Voltage", 6, 4176))
                s_DefaultChannels.Add(New Channel(4183, "V HRMS N", "Neutral Harmonic RMS Voltage", 7, 4176))
                ' HRMS R is 4176 + 8 = 4184.
                s_DefaultChannels.Add(New Channel(4184, "V HRMS R", "Residual Harmonic RMS Voltage", 8, 4176))
                ' HRMS Net is 4176 + 9 = 4185. The next entry jumps to 4187 because the All code
                ' is not used.
                s_DefaultChannels.Add(New Channel(4185, "V HRMS Net", "Net Harmonic RMS Voltage", 9, 4176))
                ' Avg LN is 4176 + 11 = 4187.
                s_DefaultChannels.Add(New Channel(4187, "V HRMS Avg LN", "Avg LN Harmonic RMS Voltage", 11, 4176))
                ' Avg LL is 4176 + 12 = 4188.
                s_DefaultChannels.Add(New Channel(4188, "V HRMS Avg LL", "Avg LL Harmonic RMS Voltage", 12, 4176))
                ' 4192 - 4096 = 96, and 96 / 16 = 6, giving rank 6. The current THD group 8288
                ' sits at the same offset of 96 from its own root.
                s_DefaultChannels.Add(New Channel(4192, "V THD", "Voltage Total Harmonic Distortion", 6, 4096))
                ' THD A is 4192 + 1 = 4193, parented to 4192.
                s_DefaultChannels.Add(New Channel(4193, "V THD A", "Phase A Voltage Total Harmonic Distortion", 1, 4192))
                ' THD B is 4192 + 2 = 4194.
                s_DefaultChannels.Add(New Channel(4194, "V THD B", "Phase B Voltage Total Harmonic Distortion", 2, 4192))
                s_DefaultChannels.Add(New Channel(4195, "V THD C", "Phase C Voltage Total Harmonic Distortion", 3, 4192))
                s_DefaultChannels.Add(New Channel(4196, "V THD AB", "Phase AB Voltage Total Harmonic Distortion", 4, 4192))
                ' THD BC is 4192 + 5 = 4197.
                s_DefaultChannels.Add(New Channel(4197, "V THD BC", "Phase BC Voltage Total Harmonic Distortion", 5, 4192))
                s_DefaultChannels.Add(New Channel(4198, "V THD CA", "Phase CA Voltage Total Harmonic Distortion", 6, 4192))
                ' THD N is 4192 + 7 = 4199.
                s_DefaultChannels.Add(New Channel(4199, "V THD N", "Neutral Voltage Total Harmonic Distortion", 7, 4192))
                s_DefaultChannels.Add(New Channel(4200, "V THD R", "Residual Voltage Total Harmonic Distortion", 8, 4192))
                ' THD Net is 4192 + 9 = 4201. ID 4202 is skipped because there is no All child.
                s_DefaultChannels.Add(New Channel(4201, "V THD Net", "Net Voltage Total Harmonic Distortion", 9, 4192))
                ' Avg LN is 4192 + 11 = 4203.
                s_DefaultChannels.Add(New Channel(4203, "V THD Avg LN", "Avg LN Voltage Total Harmonic Distortion", 11, 4192))
                ' Avg LL is 4192 + 12 = 4204. The statistics loop turns it into 268439660, with
                ' parent 268435456 + 4192 = 268439648.
                s_DefaultChannels.Add(New Channel(4204, "V THD Avg LL", "Avg LL Voltage Total Harmonic Distortion", 12, 4192))
                ' 4208 - 4096 = 112, and 112 / 16 = 7, giving rank 7. Net is 4208 + 9 = 4217.
                s_DefaultChannels.Add(New Channel(4208, "V ETHD", "Voltage Even Harmonic Distortion", 7, 4096))
                ' ETHD A is 4208 + 1 = 4209.
                s_DefaultChannels.Add(New Channel(4209, "V ETHD A", "Phase A Voltage Even Harmonic Distortion", 1, 4208))
                ' ETHD B is 4208 + 2 = 4210.
                s_DefaultChannels.Add(New Channel(4210, "V ETHD B", "Phase B Voltage Even Harmonic Distortion", 2, 4208))
                s_DefaultChannels.Add(New Channel(4211, "V ETHD C", "Phase C Voltage Even Harmonic Distortion", 3, 4208))
                s_DefaultChannels.Add(New Channel(4212, "V ETHD AB", "Phase AB Voltage Even Harmonic Distortion", 4, 4208))
                ' ETHD BC is 4208 + 5 = 4213.
                s_DefaultChannels.Add(New Channel(4213, "V ETHD BC", "Phase BC Voltage Even Harmonic Distortion", 5, 4208))
                s_DefaultChannels.Add(New Channel(4214, "V ETHD CA", "Phase CA Voltage Even Harmonic Distortion", 6, 4208))
                ' ETHD N is 4208 + 7 = 4215.
                s_DefaultChannels.Add(New Channel(4215, "V ETHD N", "Neutral Voltage Even Harmonic Distortion", 7, 4208))
                s_DefaultChannels.Add(New Channel(4216, "V ETHD R", "Residual Voltage Even Harmonic Distortion", 8, 4208))
                s_DefaultChannels.Add(New Channel(4217, "V ETHD Net", "Net Voltage Even Harmonic Distortion", 9, 4208))
                ' Avg LN is 4208 + 11 = 4219. The gap at 4218 is the unused All code.
                s_DefaultChannels.Add(New Channel(4219, "V ETHD Avg LN", "Avg LN Voltage Even Harmonic Distortion", 11, 4208))
                ' Avg LL is 4208 + 12 = 4220.
                s_DefaultChannels.Add(New Channel(4220, "V ETHD Avg LL", "Avg LL Voltage Even Harmonic Distortion", 12, 4208))
                ' 4224 - 4096 = 128, and 128 / 16 = 8, giving rank 8. The children run from 4225
                ' to 4236.
                s_DefaultChannels.Add(New Channel(4224, "V OTHD", "Voltage Odd Harmonic Distortion", 8, 4096))
                ' OTHD A is 4224 + 1 = 4225.
                s_DefaultChannels.Add(New Channel(4225, "V OTHD A", "Phase A Voltage Odd Harmonic Distortion", 1, 4224))
                ' OTHD B is 4224 + 2 = 4226.
                s_DefaultChannels.Add(New Channel(4226, "V OTHD B", "Phase B Voltage Odd Harmonic Distortion", 2, 4224))
                s_DefaultChannels.Add(New Channel(4227, "V OTHD C", "Phase C Voltage Odd Harmonic Distortion", 3, 4224))
                s_DefaultChannels.Add(New Channel(4228, "V OTHD AB", "Phase AB Voltage Odd Harmonic Distortion", 4, 4224))
                ' OTHD BC is 4224 + 5 = 4229.
                s_DefaultChannels.Add(New Channel(4229, "V OTHD BC", "Phase BC Voltage Odd Harmonic Distortion", 5, 4224))
                s_DefaultChannels.Add(New Channel(4230, "V OTHD CA", "Phase CA Voltage Odd Harmonic Distortion", 6, 4224))
                ' OTHD N is 4224 + 7 = 4231.
                s_DefaultChannels.Add(New Channel(4231, "V OTHD N", "Neutral Voltage Odd Harmonic Distortion", 7, 4224))
                s_DefaultChannels.Add(New Channel(4232, "V OTHD R", "Residual Voltage Odd Harmonic Distortion", 8, 4224))
                ' OTHD Net is 4224 + 9 = 4233. Avg LN follows at 4235, skipping the All ID 4234.
                s_DefaultChannels.Add(New Channel(4233, "V OTHD Net", "Net Voltage Odd Harmonic Distortion", 9, 4224))
                ' Avg LN is 4224 + 11 = 4235.
                s_DefaultChannels.Add(New Channel(4235, "V OTHD Avg LN", "Avg LN Voltage Odd Harmonic Distortion", 11, 4224))
                ' Avg LL is 4224 + 12 = 4236. The frequency group that follows sits at 4240.
                s_DefaultChannels.Add(New Channel(4236, "V OTHD Avg LL", "Avg LL Voltage Odd Harmonic Distortion", 12, 4224))
                ' 4240 - 4096 = 144, and 144 / 16 = 9, giving rank 9. This group has no per-phase
                ' children, so 4241 to 4255 are unused. A child added here would take 4240 + its
                ' rank.
                s_DefaultChannels.Add(New Channel(4240, "V Freq", "Voltage Frequency", 9, 4096))
                ' 4256 - 4096 = 160, and 160 / 16 = 10, giving rank 10. The current crest factor
                ' group 8352 uses the same offset of 160.
                s_DefaultChannels.Add(New Channel(4256, "V CF", "Voltage Crest Factor", 10, 4096))
                ' CF A is 4256 + 1 = 4257. The crest factor group skips offset 144 only in the
                ' sense that 4240 belongs to the childless frequency group.
                s_DefaultChannels.Add(New Channel(4257, "V CF A", "Phase A Voltage Crest Factor", 1, 4256))
                ' CF B is 4256 + 2 = 4258.
                s_DefaultChannels.Add(New Channel(4258, "V CF B", "Phase B Voltage Crest Factor", 2, 4256))
                s_DefaultChannels.Add(New Channel(4259, "V CF C", "Phase C Voltage Crest Factor", 3, 4256))
                s_DefaultChannels.Add(New Channel(4260, "V CF AB", "Phase AB Voltage Crest Factor", 4, 4256))
                ' CF BC is 4256 + 5 = 4261.
                s_DefaultChannels.Add(New Channel(4261, "V CF BC", "Phase BC Voltage Crest Factor", 5, 4256))
                s_DefaultChannels.Add(New Channel(4262, "V CF CA", "Phase CA Voltage Crest Factor", 6, 4256))
                ' CF N is 4256 + 7 = 4263.
                s_DefaultChannels.Add(New Channel(4263, "V CF N", "Neutral Voltage Crest Factor", 7, 4256))
                s_DefaultChannels.Add(New Channel(4264, "V CF R", "Residual Voltage Crest Factor", 8, 4256))
                ' CF Net is 4256 + 9 = 4265.
                s_DefaultChannels.Add(New Channel(4265, "V CF Net", "Net Voltage Crest Factor", 9, 4256))
                ' Avg LN is 4256 + 11 = 4267. ID 4266 stays empty because no All entry is listed.
                s_DefaultChannels.Add(New Channel(4267, "V CF Avg LN", "Avg LN Voltage Crest Factor", 11, 4256))
                ' Avg LL is 4256 + 12 = 4268.
                s_DefaultChannels.Add(New Channel(4268, "V CF Avg LL", "Avg LL Voltage Crest Factor", 12, 4256))
                ' 4272 - 4096 = 176, and 176 / 16 = 11, giving rank 11. Avg LL is 4272 + 12 =
                ' 4284.
                s_DefaultChannels.Add(New Channel(4272, "V FF", "Voltage Form Factor", 11, 4096))
                ' FF A is 4272 + 1 = 4273.
                s_DefaultChannels.Add(New Channel(4273, "V FF A", "Phase A Voltage Form Factor", 1, 4272))
                ' FF B is 4272 + 2 = 4274.
                s_DefaultChannels.Add(New Channel(4274, "V FF B", "Phase B Voltage Form Factor", 2, 4272))
                s_DefaultChannels.Add(New Channel(4275, "V FF C", "Phase C Voltage Form Factor", 3, 4272))
                s_DefaultChannels.Add(New Channel(4276, "V FF AB", "Phase AB Voltage Form Factor", 4, 4272))
                s_DefaultChannels.Add(New Channel(4277, "V FF BC", "Phase BC Voltage Form Factor", 5, 4272))
                ' FF CA is 4272 + 6 = 4278.
                s_DefaultChannels.Add(New Channel(4278, "V FF CA", "Phase CA Voltage Form Factor", 6, 4272))
                s_DefaultChannels.Add(New Channel(4279, "V FF N", "Neutral Voltage Form Factor", 7, 4272))
                ' FF R is 4272 + 8 = 4280.
                s_DefaultChannels.Add(New Channel(4280, "V FF R", "Residual Voltage Form Factor", 8, 4272))
                s_DefaultChannels.Add(New Channel(4281, "V FF Net", "Net Voltage Form Factor", 9, 4272))
                ' FF Avg LN is 4272 + 11 = 4283. The missing All code leaves 4282 unused.
                s_DefaultChannels.Add(New Channel(4283, "V FF Avg LN", "Avg LN Voltage Form Factor", 11, 4272))
                ' As the last form factor child, its statistics copy becomes 268435456 + 4284 =
                ' 268439740.
                s_DefaultChannels.Add(New Channel(4284, "V FF Avg LL", "Avg LL Voltage Form Factor", 12, 4272))
                ' 4288 - 4096 = 192, and 192 / 16 = 12, giving rank 12. The children run from 4289
                ' to 4300.
                s_DefaultChannels.Add(New Channel(4288, "V AS", "Voltage Arithmetic Sum", 12, 4096))
                ' AS A is 4288 + 1 = 4289.
                s_DefaultChannels.Add(New Channel(4289, "V AS A", "Phase A Voltage Arithmetic Sum", 1, 4288))
                ' AS B is 4288 + 2 = 4290.
                s_DefaultChannels.Add(New Channel(4290, "V AS B", "Phase B Voltage Arithmetic Sum", 2, 4288))
                s_DefaultChannels.Add(New Channel(4291, "V AS C", "Phase C Voltage Arithmetic Sum", 3, 4288))
                s_DefaultChannels.Add(New Channel(4292, "V AS AB", "Phase AB Voltage Arithmetic Sum", 4, 4288))
                s_DefaultChannels.Add(New Channel(4293, "V AS BC", "Phase BC Voltage Arithmetic Sum", 5, 4288))
                ' AS CA is 4288 + 6 = 4294.
                s_DefaultChannels.Add(New Channel(4294, "V AS CA", "Phase CA Voltage Arithmetic Sum", 6, 4288))
                s_DefaultChannels.Add(New Channel(4295, "V AS N", "Neutral Voltage Arithmetic Sum", 7, 4288))
                ' AS R is 4288 + 8 = 4296.
                s_DefaultChannels.Add(New Channel(4296, "V AS R", "Residual Voltage Arithmetic Sum", 8, 4288))
                s_DefaultChannels.Add(New Channel(4297, "V AS Net", "Net Voltage Arithmetic Sum", 9, 4288))
                ' AS Avg LN is 4288 + 11 = 4299, after Net at 4297.
                s_DefaultChannels.Add(New Channel(4299, "V AS Avg LN", "Avg LN Voltage Arithmetic Sum", 11, 4288))
                ' Its statistics copy is 268435456 + 4300 = 268439756, and its parent becomes
                ' 268439744.
                s_DefaultChannels.Add(New Channel(4300, "V AS Avg LL", "Avg LL Voltage Arithmetic Sum", 12, 4288))
                ' 4304 - 4096 = 208, and 208 / 16 = 13, giving rank 13. Sequence quantities carry
                ' only an All child, at 4304 + 10 = 4314.
                s_DefaultChannels.Add(New Channel(4304, "V S0/S1", "Voltage Zero Sequence Unbalance", 13, 4096))
                ' The All child keeps code 10 even when it is the only child. Its statistics copy
                ' is 268439770, and its parent becomes 268439760.
                s_DefaultChannels.Add(New Channel(4314, "V S0/S1 All", "All Phase Voltage Zero Sequence Unbalance", 10, 4304))
                ' 4320 - 4096 = 224, and 224 / 16 = 14, giving rank 14. Its only child, All, is
                ' 4320 + 10 = 4330.
                s_DefaultChannels.Add(New Channel(4320, "V S2/S1", "Voltage Negative Sequence Component Unbalance", 14, 4096))
                ' With All as the only child, the IDs 4321 to 4329 and 4331 to 4335 inside this
                ' group have no entries.
                s_DefaultChannels.Add(New Channel(4330, "V S2/S1 All", "All Phase Voltage Negative Sequence Component Unbalance", 10, 4320))
                ' 4336 - 4096 = 240, and 240 / 16 = 15, giving rank 15. All is 4346.
                s_DefaultChannels.Add(New Channel(4336, "V SPOS", "Voltage Positive Sequence Component", 15, 4096))
                ' SPOS All is 4336 + 10 = 4346. In the statistics pass its parent 4336 becomes
                ' 268435456 + 4336 = 268439792.
                s_DefaultChannels.Add(New Channel(4346, "V SPOS All", "All Phase Voltage Positive Sequence Component", 10, 4336))
                ' 4352 - 4096 = 256, and 256 / 16 = 16, giving rank 16. The children run from 4353
                ' to 4364.
                s_DefaultChannels.Add(New Channel(4352, "V TIF", "Voltage Telephone Influence Factor", 16, 4096))
                ' TIF A is 4352 + 1 = 4353. The telephone influence group lists the full set of
                ' codes except All.
                s_DefaultChannels.Add(New Channel(4353, "V TIF A", "Phase A Voltage Telephone Influence Factor", 1, 4352))
                ' TIF B is 4352 + 2 = 4354.
                s_DefaultChannels.Add(New Channel(4354, "V TIF B", "Phase B Voltage Telephone Influence Factor", 2, 4352))
                s_DefaultChannels.Add(New Channel(4355, "V TIF C", "Phase C Voltage Telephone Influence Factor", 3, 4352))
                ' TIF AB is 4352 + 4 = 4356.
                s_DefaultChannels.Add(New Channel(4356, "V TIF AB", "Phase AB Voltage Telephone Influence Factor", 4, 4352))
                ' TIF BC is 4352 + 5 = 4357.
                s_DefaultChannels.Add(New Channel(4357, "V TIF BC", "Phase BC Voltage Telephone Influence Factor", 5, 4352))
                s_DefaultChannels.Add(New Channel(4358, "V TIF CA", "Phase CA Voltage Telephone Influence Factor", 6, 4352))
                ' TIF N is 4352 + 7 = 4359.
                s_DefaultChannels.Add(New Channel(4359, "V TIF N", "Neutral Voltage Telephone Influence Factor", 7, 4352))
                s_DefaultChannels.Add(New Channel(4360, "V TIF R", "Residual Voltage Telephone Influence Factor", 8, 4352))
                ' TIF Net is 4352 + 9 = 4361. ID 4362, the All slot, is skipped.
                s_DefaultChannels.Add(New Channel(4361, "V TIF Net", "Net Voltage Telephone Influence Factor", 9, 4352))
                ' Avg LN is 4352 + 11 = 4363.
                s_DefaultChannels.Add(New Channel(4363, "V TIF Avg LN", "Avg LN Voltage Telephone Influence Factor", 11, 4352))
                ' Avg LL is 4352 + 12 = 4364. The flicker groups that follow start at 4368.
                s_DefaultChannels.Add(New Channel(4364, "V TIF Avg LL", "Avg LL Voltage Telephone Influence Factor", 12, 4352))
                ' 4368 - 4096 = 272, and 272 / 16 = 17, giving rank 17. Flicker groups list ranks
                ' 1 to 7 only, so the last child is 4368 + 7 = 4375.
                s_DefaultChannels.Add(New Channel(4368, "V Flicker RMS", "Flicker RMS Value", 17, 4096))
                ' Flicker RMS A is 4368 + 1 = 4369.
                s_DefaultChannels.Add(New Channel(4369, "V Flicker RMS A", "Phase A Flicker RMS Value", 1, 4368))
                ' Flicker RMS B is 4368 + 2 = 4370.
                s_DefaultChannels.Add(New Channel(4370, "V Flicker RMS B", "Phase B Flicker RMS Value", 2, 4368))
                s_DefaultChannels.Add(New Channel(4371, "V Flicker RMS C", "Phase C Flicker RMS Value", 3, 4368))
                ' Flicker RMS AB is 4368 + 4 = 4372.
                s_DefaultChannels.Add(New Channel(4372, "V Flicker RMS AB", "Phase AB Flicker RMS Value", 4, 4368))
                s_DefaultChannels.Add(New Channel(4373, "V Flicker RMS BC", "Phase BC Flicker RMS Value", 5, 4368))
                ' Flicker RMS CA is 4368 + 6 = 4374.
                s_DefaultChannels.Add(New Channel(4374, "V Flicker RMS CA", "Phase CA Flicker RMS Value", 6, 4368))
                ' Neutral is 4368 + 7 = 4375, the last child. IDs 4376 to 4383 are unused before
                ' the next group at 4384.
                s_DefaultChannels.Add(New Channel(4375, "V Flicker RMS N", "Neutral Flicker RMS Value", 7, 4368))
                ' 4384 - 4096 = 288, and 288 / 16 = 18, giving rank 18. The children run from 4385
                ' to 4391.
                s_DefaultChannels.Add(New Channel(4384, "V Flicker dV/V", "Flicker dV/V Base", 18, 4096))
                ' dV/V A is 4384 + 1 = 4385.
                s_DefaultChannels.Add(New Channel(4385, "V Flicker dV/V A", "Phase A Flicker dV/V Base", 1, 4384))
                ' dV/V B is 4384 + 2 = 4386.
                s_DefaultChannels.Add(New Channel(4386, "V Flicker dV/V B", "Phase B Flicker dV/V Base", 2, 4384))
                s_DefaultChannels.Add(New Channel(4387, "V Flicker dV/V C", "Phase C Flicker dV/V Base", 3, 4384))
                ' dV/V AB is 4384 + 4 = 4388.
                s_DefaultChannels.Add(New Channel(4388, "V Flicker dV/V AB", "Phase AB Flicker dV/V Base", 4, 4384))
                s_DefaultChannels.Add(New Channel(4389, "V Flicker dV/V BC", "Phase BC Flicker dV/V Base", 5, 4384))
                ' dV/V CA is 4384 + 6 = 4390.
                s_DefaultChannels.Add(New Channel(4390, "V Flicker dV/V CA", "Phase CA Flicker dV/V Base", 6, 4384))
                ' dV/V N is 4384 + 7 = 4391. Like the other flicker groups, it stops at the
                ' neutral code.
                s_DefaultChannels.Add(New Channel(4391, "V Flicker dV/V N", "Neutral Flicker dV/V Base", 7, 4384))
                ' 4400 - 4096 = 304, and 304 / 16 = 19, giving rank 19. The children run from 4401
                ' to 4407.
                s_DefaultChannels.Add(New Channel(4400, "V Flicker Frequency", "Frequency of Maximum Flicker Harmonic", 19, 4096))
                ' Flicker Frequency A is 4400 + 1 = 4401.
                s_DefaultChannels.Add(New Channel(4401, "V Flicker Frequency A", "Phase A Frequency of Maximum Flicker Harmonic", 1, 4400))
                ' Flicker Frequency B is 4400 + 2 = 4402.
                s_DefaultChannels.Add(New Channel(4402, "V Flicker Frequency B", "Phase B Frequency of Maximum Flicker Harmonic", 2, 4400))
                s_DefaultChannels.Add(New Channel(4403, "V Flicker Frequency C", "Phase C Frequency of Maximum Flicker Harmonic", 3, 4400))
                ' Flicker Frequency AB is 4400 + 4 = 4404.
                s_DefaultChannels.Add(New Channel(4404, "V Flicker Frequency AB", "Phase AB Frequency of Maximum Flicker Harmonic", 4, 4400))
                s_DefaultChannels.Add(New Channel(4405, "V Flicker Frequency BC", "Phase BC Frequency of Maximum Flicker Harmonic", 5, 4400))
                ' Flicker Frequency CA is 4400 + 6 = 4406.
                s_DefaultChannels.Add(New Channel(4406, "V Flicker Frequency CA", "Phase CA Frequency of Maximum Flicker Harmonic", 6, 4400))
                ' Flicker Frequency N is 4400 + 7 = 4407.
                s_DefaultChannels.Add(New Channel(4407, "V Flicker Frequency N", "Neutral Frequency of Maximum Flicker Harmonic", 7, 4400))
                ' 4416 - 4096 = 320, and 320 / 16 = 20, giving rank 20. The children run from 4417
                ' to 4423.
                s_DefaultChannels.Add(New Channel(4416, "V Flicker Magnitude", "Magnitude of Maximum Flicker Harmonic", 20, 4096))
                ' Flicker Magnitude A is 4416 + 1 = 4417.
                s_DefaultChannels.Add(New Channel(4417, "V Flicker Magnitude A", "Phase A Magnitude of Maximum Flicker Harmonic", 1, 4416))
                ' Flicker Magnitude B is 4416 + 2 = 4418.
                s_DefaultChannels.Add(New Channel(4418, "V Flicker Magnitude B", "Phase B Magnitude of Maximum Flicker Harmonic", 2, 4416))
                s_DefaultChannels.Add(New Channel(4419, "V Flicker Magnitude C", "Phase C Magnitude of Maximum Flicker Harmonic", 3, 4416))
                ' Flicker Magnitude AB is 4416 + 4 = 4420.
                s_DefaultChannels.Add(New Channel(4420, "V Flicker Magnitude AB", "Phase AB Magnitude of Maximum Flicker Harmonic", 4, 4416))
                s_DefaultChannels.Add(New Channel(4421, "V Flicker Magnitude BC", "Phase BC Magnitude of Maximum Flicker Harmonic", 5, 4416))
                ' Flicker Magnitude CA is 4416 + 6 = 4422.
                s_DefaultChannels.Add(New Channel(4422, "V Flicker Magnitude CA", "Phase CA Magnitude of Maximum Flicker Harmonic", 6, 4416))
                ' Flicker Magnitude N is 4416 + 7 = 4423.
                s_DefaultChannels.Add(New Channel(4423, "V Flicker Magnitude N", "Neutral Magnitude of Maximum Flicker Harmonic", 7, 4416))
                ' 4432 - 4096 = 336, and 336 / 16 = 21, giving rank 21. The children run from 4433
                ' to 4439.
                s_DefaultChannels.Add(New Channel(4432, "V Flicker SWA", "Flicker Spectrum Weighted Average", 21, 4096))
                ' SWA A is 4432 + 1 = 4433.
                s_DefaultChannels.Add(New Channel(4433, "V Flicker SWA A", "Phase A Flicker Spectrum Weighted Average", 1, 4432))
                ' SWA B is 4432 + 2 = 4434.
                s_DefaultChannels.Add(New Channel(4434, "V Flicker SWA B", "Phase B Flicker Spectrum Weighted Average", 2, 4432))
                s_DefaultChannels.Add(New Channel(4435, "V Flicker SWA C", "Phase C Flicker Spectrum Weighted Average", 3, 4432))
                ' SWA AB is 4432 + 4 = 4436.
                s_DefaultChannels.Add(New Channel(4436, "V Flicker SWA AB", "Phase AB Flicker Spectrum Weighted Average", 4, 4432))
                s_DefaultChannels.Add(New Channel(4437, "V Flicker SWA BC", "Phase BC Flicker Spectrum Weighted Average", 5, 4432))
                ' SWA CA is 4432 + 6 = 4438.
                s_DefaultChannels.Add(New Channel(4438, "V Flicker SWA CA", "Phase CA Flicker Spectrum Weighted Average", 6, 4432))
                ' SWA N is 4432 + 7 = 4439.
                s_DefaultChannels.Add(New Channel(4439, "V Flicker SWA N", "Neutral Flicker Spectrum Weighted Average", 7, 4432))
                ' 4448 - 4096 = 352, and 352 / 16 = 22, giving rank 22. The children run from 4449
                ' to 4455.
                s_DefaultChannels.Add(New Channel(4448, "V Flicker(f))", "Flicker Spectrum", 22, 4096))
                ' Spectrum A is 4448 + 1 = 4449. The child names are the group name as written
                ' above plus the phase suffix, so a name match must use that exact text.
                s_DefaultChannels.Add(New Channel(4449, "V Flicker(f)) A", "Phase A Flicker Spectrum", 1, 4448))
                ' Spectrum B is 4448 + 2 = 4450.
                s_DefaultChannels.Add(New Channel(4450, "V Flicker(f)) B", "Phase B Flicker Spectrum", 2, 4448))
                s_DefaultChannels.Add(New Channel(4451, "V Flicker(f)) C", "Phase C Flicker Spectrum", 3, 4448))
                ' Spectrum AB is 4448 + 4 = 4452.
                s_DefaultChannels.Add(New Channel(4452, "V Flicker(f)) AB", "Phase AB Flicker Spectrum", 4, 4448))
                s_DefaultChannels.Add(New Channel(4453, "V Flicker(f)) BC", "Phase BC Flicker Spectrum", 5, 4448))
                ' Spectrum CA is 4448 + 6 = 4454.
                s_DefaultChannels.Add(New Channel(4454, "V Flicker(f)) CA", "Phase CA Flicker Spectrum", 6, 4448))
                ' Spectrum N is 4448 + 7 = 4455.
                s_DefaultChannels.Add(New Channel(4455, "V Flicker(f)) N", "Neutral Flicker Spectrum", 7, 4448))
                ' 4464 - 4096 = 368, and 368 / 16 = 23, giving rank 23. The current group 8560
                ' uses the same offset of 368. All is 4474.
                s_DefaultChannels.Add(New Channel(4464, "V SNEG", "Voltage Negative Sequence Component", 23, 4096))
                ' In the statistics pass this All entry becomes 268435456 + 4474 = 268439930, with
                ' parent 268439920.
                s_DefaultChannels.Add(New Channel(4474, "V SNEG All", "All Phase Voltage Negative Sequence Component", 10, 4464))
                ' 4480 - 4096 = 384, and 384 / 16 = 24, giving rank 24. All is 4490, and the
                ' current counterpart 8576 sits at the same offset.
                s_DefaultChannels.Add(New Channel(4480, "V SZERO", "Voltage Zero Sequence Component", 24, 4096))
                ' SZERO All is 4490. Its copy is 268439946, with parent 268435456 + 4480 =
                ' 268439936.
                s_DefaultChannels.Add(New Channel(4490, "V SZERO All", "All Phase Voltage Zero Sequence Component", 10, 4480))
                ' 4496 - 4096 = 400, and 400 / 16 = 25, giving rank 25. The children run from 4497
                ' to 4503.
                s_DefaultChannels.Add(New Channel(4496, "V Flicker Pst", "Short Term Severity Value (Pst))", 25, 4096))
                ' Pst A is 4496 + 1 = 4497.
                s_DefaultChannels.Add(New Channel(4497, "V Flicker Pst A", "Phase A Short Term Severity Value (Pst))", 1, 4496))
                ' Pst B is 4496 + 2 = 4498.
                s_DefaultChannels.Add(New Channel(4498, "V Flicker Pst B", "Phase B Short Term Severity Value (Pst))", 2, 4496))
                s_DefaultChannels.Add(New Channel(4499, "V Flicker Pst C", "Phase C Short Term Severity Value (Pst))", 3, 4496))
                ' Pst AB is 4496 + 4 = 4500.
                s_DefaultChannels.Add(New Channel(4500, "V Flicker Pst AB", "Phase AB Short Term Severity Value (Pst))", 4, 4496))
                s_DefaultChannels.Add(New Channel(4501, "V Flicker Pst BC", "Phase BC Short Term Severity Value (Pst))", 5, 4496))
                ' Pst CA is 4496 + 6 = 4502.
                s_DefaultChannels.Add(New Channel(4502, "V Flicker Pst CA", "Phase CA Short Term Severity Value (Pst))", 6, 4496))
                ' This name ends in "Neutral" instead of "N", but it still uses code 7, so its ID
                ' is 4496 + 7 = 4503. A lookup by name must use the longer suffix for this group.
                s_DefaultChannels.Add(New Channel(4503, "V Flicker Pst Neutral", "Neutral Short Term Severity Value (Pst))", 7, 4496))
                ' The long term group follows the /16 rule: 4512 - 4096 = 416, and 416 / 16 = 26,
                ' giving rank 26. Its children run from 4513 to 4519.
                s_DefaultChannels.Add(New Channel(4512, "V Flicker Plt", "Long Term Severity Value (Plt))", 26, 4096))
                ' Plt A is 4512 + 1 = 4513.
                s_DefaultChannels.Add(New Channel(4513, "V Flicker Plt A", "Phase A Long Term Severity Value (Plt))", 1, 4512))
                ' Plt B is 4512 + 2 = 4514.
                s_DefaultChannels.Add(New Channel(4514, "V Flicker Plt B", "Phase B Long Term Severity Value (Plt))", 2, 4512))
                s_DefaultChannels.Add(New Channel(4515, "V Flicker Plt C", "Phase C Long Term Severity Value (Plt))", 3, 4512))
                ' Plt AB is 4512 + 4 = 4516.
                s_DefaultChannels.Add(New Channel(4516, "V Flicker Plt AB", "Phase AB Long Term Severity Value (Plt))", 4, 4512))
                s_DefaultChannels.Add(New Channel(4517, "V Flicker Plt BC", "Phase BC Long Term Severity Value (Plt))", 5, 4512))
                ' Plt CA is 4512 + 6 = 4518.
                s_DefaultChannels.Add(New Channel(4518, "V Flicker Plt CA", "Phase CA Long Term Severity Value (Plt))", 6, 4512))
                ' Neutral is 4512 + 7 = 4519. Its statistics copy is 268439975, and its parent
                ' becomes 268435456 + 4512 = 268439968.
                s_DefaultChannels.Add(New Channel(4519, "V Flicker Plt Neutral", "Neutral Long Term Severity Value (Plt))", 7, 4512))
                ' 4528 - 4096 = 432, and 432 / 16 = 27, giving rank 27. After N at 4535 the next
                ' children are Avg LN at 4539 and Avg LL at 4540.
                s_DefaultChannels.Add(New Channel(4528, "V TIF RMS", "TIF Normalized to RMS", 27, 4096))
                ' TIF RMS A is 4528 + 1 = 4529.
                s_DefaultChannels.Add(New Channel(4529, "V TIF RMS A", "Phase A TIF Normalized to RMS", 1, 4528))
                ' TIF RMS B is 4528 + 2 = 4530.
                s_DefaultChannels.Add(New Channel(4530, "V TIF RMS B", "Phase B TIF Normalized to RMS", 2, 4528))
                s_DefaultChannels.Add(New Channel(4531, "V TIF RMS C", "Phase C TIF Normalized to RMS", 3, 4528))
                ' TIF RMS AB is 4528 + 4 = 4532.
                s_DefaultChannels.Add(New Channel(4532, "V TIF RMS AB", "Phase AB TIF Normalized to RMS", 4, 4528))
                s_DefaultChannels.Add(New Channel(4533, "V TIF RMS BC", "Phase BC TIF Normalized to RMS", 5, 4528))
                ' TIF RMS CA is 4528 + 6 = 4534.
                s_DefaultChannels.Add(New Channel(4534, "V TIF RMS CA", "Phase CA TIF Normalized to RMS", 6, 4528))
                s_DefaultChannels.Add(New Channel(4535, "V TIF RMS Neutral", "Neutral TIF Normalized to RMS", 7, 4528))
                ' Codes 8 to 10 are not listed, so 4536 to 4538 are empty between Neutral and Avg
                ' LN.
                s_DefaultChannels.Add(New Channel(4539, "V TIF RMS Avg LN", "Avg LN TIF Normalized to RMS", 11, 4528))
                ' Avg LL is 4528 + 12 = 4540.
                s_DefaultChannels.Add(New Channel(4540, "V TIF RMS Avg LL", "Avg LL TIF Normalized to RMS", 12, 4528))
                ' 4544 - 4096 = 448, and 448 / 16 = 28, giving rank 28. The children run from 4545
                ' to 4551.
                s_DefaultChannels.Add(New Channel(4544, "V Flicker Plt Slide", "Sliding Long Term Severity Value (Plt))", 28, 4096))
                ' Plt Slide A is 4544 + 1 = 4545.
                s_DefaultChannels.Add(New Channel(4545, "V Flicker Plt Slide A", "Phase A Sliding Long Term Severity Value (Plt))", 1, 4544))
                ' Plt Slide B is 4544 + 2 = 4546.
                s_DefaultChannels.Add(New Channel(4546, "V Flicker Plt Slide B", "Phase B Sliding Long Term Severity Value (Plt))", 2, 4544))
                s_DefaultChannels.Add(New Channel(4547, "V Flicker Plt Slide C", "Phase C Sliding Long Term Severity Value (Plt))", 3, 4544))
                ' Plt Slide AB is 4544 + 4 = 4548.
                s_DefaultChannels.Add(New Channel(4548, "V Flicker Plt Slide AB", "Phase AB Sliding Long Term Severity Value (Plt))", 4, 4544))
                s_DefaultChannels.Add(New Channel(4549, "V Flicker Plt Slide BC", "Phase BC Sliding Long Term Severity Value (Plt))", 5, 4544))
                ' Plt Slide CA is 4544 + 6 = 4550.
                s_DefaultChannels.Add(New Channel(4550, "V Flicker Plt Slide CA", "Phase CA Sliding Long Term Severity Value (Plt))", 6, 4544))
                ' Plt Slide N is 4544 + 7 = 4551. This group ends on a name with "N", unlike the
                ' Pst and Plt groups above, which end in "Neutral".
                s_DefaultChannels.Add(New Channel(4551, "V Flicker Plt Slide N", "Neutral Sliding Long Term Severity Value (Plt))", 7, 4544))
                ' 4560 - 4096 = 464, and 464 / 16 = 29, giving rank 29. These names carry no "V "
                ' prefix, so a match on that prefix will not find them.
                s_DefaultChannels.Add(New Channel(4560, "RVC", "Rapid Voltage Change", 29, 4096))
                ' RVC A is 4560 + 1 = 4561. The parentID 4560 still places it under the voltage
                ' root through its group, even though the names lack the "V " prefix.
                s_DefaultChannels.Add(New Channel(4561, "RVC A", "Phase A Rapid Voltage Change", 1, 4560))
                ' RVC B is 4560 + 2 = 4562.
                s_DefaultChannels.Add(New Channel(4562, "RVC B", "Phase B Rapid Voltage Change", 2, 4560))
                s_DefaultChannels.Add(New Channel(4563, "RVC C", "Phase C Rapid Voltage Change", 3, 4560))
                ' RVC AB is 4560 + 4 = 4564.
                s_DefaultChannels.Add(New Channel(4564, "RVC AB", "Phase AB Rapid Voltage Change", 4, 4560))
                s_DefaultChannels.Add(New Channel(4565, "RVC BC", "Phase BC Rapid Voltage Change", 5, 4560))
                ' RVC CA is 4560 + 6 = 4566.
                s_DefaultChannels.Add(New Channel(4566, "RVC CA", "Phase CA Rapid Voltage Change", 6, 4560))
                ' Neutral is 4560 + 7 = 4567. In the statistics pass it becomes 268440023.
                s_DefaultChannels.Add(New Channel(4567, "RVC Neutral", "Neutral Rapid Voltage Change", 7, 4560))
                ' 4576 - 4096 = 480, and 480 / 16 = 30, giving rank 30. This group has no
                ' children.
                s_DefaultChannels.Add(New Channel(4576, "Frequency In-Range Stats", "Frequency In-Range Statistics", 30, 4096))
                ' 4592 - 4096 = 496, and 496 / 16 = 31, giving rank 31. This group has no
                ' children.
                s_DefaultChannels.Add(New Channel(4592, "Mains Signaling In-Range Stats", "Mains Signaling In-Range Statistics", 31, 4096))
                ' V THD with fundamental
                s_DefaultChannels.Add(New Channel(4768, "V THD RMS", "Total THD Normalized to RMS", 42, 4096))
                ' These are children of 4768, where 4768 - 4096 = 672 and 672 / 16 = 42, giving
                ' rank 42. The current group 8864 sits at the same offset of 672 with the same
                ' rank.
                s_DefaultChannels.Add(New Channel(4769, "V THD RMS A", "Phase A Total THD Normalized to RMS", 1, 4768))
                ' THD RMS B is 4768 + 2 = 4770.
                s_DefaultChannels.Add(New Channel(4770, "V THD RMS B", "Phase B Total THD Normalized to RMS", 2, 4768))
                ' THD RMS C is 4768 + 3 = 4771.
                s_DefaultChannels.Add(New Channel(4771, "V THD RMS C", "Phase C Total THD Normalized to RMS", 3, 4768))
                s_DefaultChannels.Add(New Channel(4772, "V THD RMS AB", "Phase AB Total THD Normalized to RMS", 4, 4768))
                ' THD RMS BC is 4768 + 5 = 4773.
                s_DefaultChannels.Add(New Channel(4773, "V THD RMS BC", "Phase BC Total THD Normalized to RMS", 5, 4768))
                s_DefaultChannels.Add(New Channel(4774, "V THD RMS CA", "Phase CA Total THD Normalized to RMS", 6, 4768))
                ' Neutral is 4768 + 7 = 4775. The R, Net and All codes are not listed, so 4776 to
                ' 4778 are unused.
                s_DefaultChannels.Add(New Channel(4775, "V THD RMS Neutral", "Neutral Total THD Normalized to RMS", 7, 4768))
                ' Avg LN is 4768 + 11 = 4779.
                s_DefaultChannels.Add(New Channel(4779, "V THD RMS Avg LN", "Avg LN Total THD Normalized to RMS", 11, 4768))
                ' Avg LL is 4768 + 12 = 4780.
                s_DefaultChannels.Add(New Channel(4780, "V THD RMS Avg LL", "Avg LL Total THD Normalized to RMS", 12, 4768))
                ' V THDOdd
                s_DefaultChannels.Add(New Channel(4784, "V THD RMS Odd", "Total Odd THD Normalized to RMS", 43, 4096))
                ' These are children of 4784, which is offset 688, 688 / 16 = 43. The current
                ' counterpart is 8880.
                s_DefaultChannels.Add(New Channel(4785, "V THD RMS Odd A", "Phase A Total Odd THD Normalized to RMS", 1, 4784))
                ' Odd B is 4784 + 2 = 4786.
                s_DefaultChannels.Add(New Channel(4786, "V THD RMS Odd B", "Phase B Total Odd THD Normalized to RMS", 2, 4784))
                ' Odd C is 4784 + 3 = 4787.
                s_DefaultChannels.Add(New Channel(4787, "V THD RMS Odd C", "Phase C Total Odd THD Normalized to RMS", 3, 4784))
                s_DefaultChannels.Add(New Channel(4788, "V THD RMS Odd AB", "Phase AB Total Odd THD Normalized to RMS", 4, 4784))
                ' Odd BC is 4784 + 5 = 4789.
                s_DefaultChannels.Add(New Channel(4789, "V THD RMS Odd BC", "Phase BC Total Odd THD Normalized to RMS", 5, 4784))
                s_DefaultChannels.Add(New Channel(4790, "V THD RMS Odd CA", "Phase CA Total Odd THD Normalized to RMS", 6, 4784))
                ' Odd Neutral is 4784 + 7 = 4791. The next entry jumps to 4795 with code 11.
                s_DefaultChannels.Add(New Channel(4791, "V THD RMS Odd Neutral", "Neutral Total Odd THD Normalized to RMS", 7, 4784))
                ' Odd Avg LN is 4784 + 11 = 4795.
                s_DefaultChannels.Add(New Channel(4795, "V THD RMS Odd Avg LN", "Avg LN Total Odd THD Normalized to RMS", 11, 4784))
                ' Odd Avg LL is 4784 + 12 = 4796.
                s_DefaultChannels.Add(New Channel(4796, "V THD RMS Odd Avg LL", "Avg LL Total Odd THD Normalized to RMS", 12, 4784))
                ' V THDEven
                s_DefaultChannels.Add(New Channel(4800, "V THD RMS Even", "Total Even THD Normalized to RMS", 44, 4096))
                ' These are children of 4800, which is offset 704, 704 / 16 = 44. The current
                ' counterpart is 8896.
                s_DefaultChannels.Add(New Channel(4801, "V THD RMS Even A", "Phase A Total Even THD Normalized to RMS", 1, 4800))
                ' Even B is 4800 + 2 = 4802.
                s_DefaultChannels.Add(New Channel(4802, "V THD RMS Even B", "Phase B Total Even THD Normalized to RMS", 2, 4800))
                ' Even C is 4800 + 3 = 4803.
                s_DefaultChannels.Add(New Channel(4803, "V THD RMS Even C", "Phase C Total Even THD Normalized to RMS", 3, 4800))
                s_DefaultChannels.Add(New Channel(4804, "V THD RMS Even AB", "Phase AB Total Even THD Normalized to RMS", 4, 4800))
                ' Even BC is 4800 + 5 = 4805.
                s_DefaultChannels.Add(New Channel(4805, "V THD RMS Even BC", "Phase BC Total Even THD Normalized to RMS", 5, 4800))
                s_DefaultChannels.Add(New Channel(4806, "V THD RMS Even CA", "Phase CA Total Even THD Normalized to RMS", 6, 4800))
                ' Even Neutral is 4800 + 7 = 4807.
                s_DefaultChannels.Add(New Channel(4807, "V THD RMS Even Neutral", "Neutral Total Even THD Normalized to RMS", 7, 4800))
                ' Even Avg LN is 4800 + 11 = 4811, skipping 4808 to 4810.
                s_DefaultChannels.Add(New Channel(4811, "V THD RMS Even Avg LN", "Avg LN Total Even THD Normalized to RMS", 11, 4800))
                ' Even Avg LL is 4800 + 12 = 4812.
                s_DefaultChannels.Add(New Channel(4812, "V THD RMS Even Avg LL", "Avg LL Total Even THD Normalized to RMS", 12, 4800))

                ' V TID
                s_DefaultChannels.Add(New Channel(4816, "V TID", "Total Interharmonic Distortion", 45, 4096))
                ' These are children of 4816, which is offset 720, 720 / 16 = 45. The current
                ' counterpart is 8912.
                s_DefaultChannels.Add(New Channel(4817, "V TID A", "Phase A Total Interharmonic Distortion", 1, 4816))
                ' TID B is 4816 + 2 = 4818.
                s_DefaultChannels.Add(New Channel(4818, "V TID B", "Phase B Total Interharmonic Distortion", 2, 4816))
                ' TID C is 4816 + 3 = 4819.
                s_DefaultChannels.Add(New Channel(4819, "V TID C", "Phase C Total Interharmonic Distortion", 3, 4816))
                s_DefaultChannels.Add(New Channel(4820, "V TID AB", "Phase AB Total Interharmonic Distortion", 4, 4816))
                ' TID BC is 4816 + 5 = 4821.
                s_DefaultChannels.Add(New Channel(4821, "V TID BC", "Phase BC Total Interharmonic Distortion", 5, 4816))
                s_DefaultChannels.Add(New Channel(4822, "V TID CA", "Phase CA Total Interharmonic Distortion", 6, 4816))
                ' TID Neutral is 4816 + 7 = 4823.
                s_DefaultChannels.Add(New Channel(4823, "V TID Neutral", "Neutral Total Interharmonic Distortion", 7, 4816))
                ' TID Avg LN is 4816 + 11 = 4827.
                s_DefaultChannels.Add(New Channel(4827, "V TID Avg LN", "Avg LN Total Interharmonic Distortion", 11, 4816))
                ' TID Avg LL is 4816 + 12 = 4828.
                s_DefaultChannels.Add(New Channel(4828, "V TID Avg LL", "Avg LL Total Interharmonic Distortion", 12, 4816))

                ' V TID normalized to RMS
                s_DefaultChannels.Add(New Channel(4832, "V TID RMS", "Total Interharmonic Distortion Normalized to RMS", 46, 4096))
                ' These are children of 4832, which is offset 736, 736 / 16 = 46. The current
                ' counterpart is 8928.
                s_DefaultChannels.Add(New Channel(4833, "V TID RMS A", "Phase A Total Interharmonic Distortion Normalized to RMS", 1, 4832))
                ' TID RMS B is 4832 + 2 = 4834.
                s_DefaultChannels.Add(New Channel(4834, "V TID RMS B", "Phase B Total Interharmonic Distortion Normalized to RMS", 2, 4832))
                ' TID RMS C is 4832 + 3 = 4835.
                s_DefaultChannels.Add(New Channel(4835, "V TID RMS C", "Phase C Total Interharmonic Distortion Normalized to RMS", 3, 4832))
                s_DefaultChannels.Add(New Channel(4836, "V TID RMS AB", "Phase AB Total Interharmonic Distortion Normalized to RMS", 4, 4832))
                ' TID RMS BC is 4832 + 5 = 4837.
                s_DefaultChannels.Add(New Channel(4837, "V TID RMS BC", "Phase BC Total Interharmonic Distortion Normalized to RMS", 5, 4832))
                s_DefaultChannels.Add(New Channel(4838, "V TID RMS CA", "Phase CA Total Interharmonic Distortion Normalized to RMS", 6, 4832))
                ' TID RMS Neutral is 4832 + 7 = 4839.
                s_DefaultChannels.Add(New Channel(4839, "V TID RMS Neutral", "Neutral Total Interharmonic Distortion Normalized to RMS", 7, 4832))
                ' TID RMS Avg LN is 4832 + 11 = 4843.
                s_DefaultChannels.Add(New Channel(4843, "V TID RMS Avg LN", "Avg LN Total Interharmonic Distortion Normalized to RMS", 11, 4832))
                ' TID RMS Avg LL is 4832 + 12 = 4844.
                s_DefaultChannels.Add(New Channel(4844, "V TID RMS Avg LL", "Avg LL Total Interharmonic Distortion Normalized to RMS", 12, 4832))

                's V Interharmonic RMS
                s_DefaultChannels.Add(New Channel(4848, "V Interharmonic RMS", "Interharmonic RMS", 47, 4096))
                ' These are children of 4848, which is offset 752, 752 / 16 = 47. The current
                ' counterpart is 8944.
                s_DefaultChannels.Add(New Channel(4849, "V Interharmonic RMS A", "Phase A Interharmonic RMS", 1, 4848))
                ' Interharmonic RMS B is 4848 + 2 = 4850.
                s_DefaultChannels.Add(New Channel(4850, "V Interharmonic RMS B", "Phase B Interharmonic RMS", 2, 4848))
                ' Interharmonic RMS C is 4848 + 3 = 4851.
                s_DefaultChannels.Add(New Channel(4851, "V Interharmonic RMS C", "Phase C Interharmonic RMS", 3, 4848))
                s_DefaultChannels.Add(New Channel(4852, "V Interharmonic RMS AB", "Phase AB Interharmonic RMS", 4, 4848))
                ' Interharmonic RMS BC is 4848 + 5 = 4853.
                s_DefaultChannels.Add(New Channel(4853, "V Interharmonic RMS BC", "Phase BC Interharmonic RMS", 5, 4848))
                s_DefaultChannels.Add(New Channel(4854, "V Interharmonic RMS CA", "Phase CA Interharmonic RMS", 6, 4848))
                ' Interharmonic RMS Neutral is 4848 + 7 = 4855.
                s_DefaultChannels.Add(New Channel(4855, "V Interharmonic RMS Neutral", "Neutral Interharmonic RMS", 7, 4848))
                ' Interharmonic RMS Avg LN is 4848 + 11 = 4859.
                s_DefaultChannels.Add(New Channel(4859, "V Interharmonic RMS Avg LN", "Avg LN Interharmonic RMS", 11, 4848))
                ' Avg LL is 4848 + 12 = 4860, and its statistics copy is 268440316. No voltage
                ' group is defined from 4864 to 5104, so the next group is 5120.
                s_DefaultChannels.Add(New Channel(4860, "V Interharmonic RMS Avg LL", "Avg LL Interharmonic RMS", 12, 4848))

                'Imbalance by max deviation from average
                s_DefaultChannels.Add(New Channel(5120, "V Imbalance", "Unbalance by max deviation from average", 64, 4096))
                ' These are children of 5120, where 5120 - 4096 = 1024 and 1024 / 16 = 64, giving
                ' rank 64. The current imbalance group 9216 sits at the same offset of 1024.
                s_DefaultChannels.Add(New Channel(5121, "V Imbalance A", "Phase A voltage imbalance by max deviation from average", 1, 5120))
                ' Imbalance B is 5120 + 2 = 5122.
                s_DefaultChannels.Add(New Channel(5122, "V Imbalance B", "Phase B voltage imbalance by max deviation from average", 2, 5120))
                ' Imbalance C is 5120 + 3 = 5123.
                s_DefaultChannels.Add(New Channel(5123, "V Imbalance C", "Phase C voltage imbalance by max deviation from average", 3, 5120))
                ' Imbalance AB is 5120 + 4 = 5124.
                s_DefaultChannels.Add(New Channel(5124, "V Imbalance AB", "Phase AB voltage imbalance by max deviation from average", 4, 5120))
                ' Imbalance BC is 5120 + 5 = 5125.
                s_DefaultChannels.Add(New Channel(5125, "V Imbalance BC", "Phase BC voltage imbalance by max deviation from average", 5, 5120))
                ' Imbalance CA is 5120 + 6 = 5126, the last child before the gap that ends at All.
                s_DefaultChannels.Add(New Channel(5126, "V Imbalance CA", "Phase CA voltage imbalance by max deviation from average", 6, 5120))

                ' There are no N, R or Net entries here, so 5127 to 5129 are unused. All is 5120 +
                ' 10 = 5130.
                s_DefaultChannels.Add(New Channel(5130, "V Imbalance All", "Three phase voltage imbalance by max deviation from average", 10, 5120))
                ' Avg LN is 5120 + 11 = 5131, directly after All.
                s_DefaultChannels.Add(New Channel(5131, "V Imbalance Avg LN", "Avg LN voltage imbalance by max deviation from average", 11, 5120))
                ' Avg LL is 5120 + 12 = 5132. In the statistics pass it becomes 268440588.
                s_DefaultChannels.Add(New Channel(5132, "V Imbalance Avg LL", "Avg LL Three phase voltage imbalance by max deviation from average", 12, 5120))

                'Voltage Phase Angle
                s_DefaultChannels.Add(New Channel(5536, "V Phase Angle", "Voltage Phase Angle", 90, 4096))
                ' These are children of 5536, where 5536 - 4096 = 1440 and 1440 / 16 = 90. The
                ' groups 9632 under the current root and 13728 under the power root use the same
                ' offset, all with rank 90.
                s_DefaultChannels.Add(New Channel(5537, "V Phase Angle A", "Phase A Voltage Phase Angle", 1, 5536))
                ' Phase Angle B is 5536 + 2 = 5538.
                s_DefaultChannels.Add(New Channel(5538, "V Phase Angle B", "Phase B Voltage Phase Angle", 2, 5536))
                ' Phase Angle C is 5536 + 3 = 5539.
                s_DefaultChannels.Add(New Channel(5539, "V Phase Angle C", "Phase C Voltage Phase Angle", 3, 5536))
                s_DefaultChannels.Add(New Channel(5540, "V Phase Angle AB", "Phase AB Voltage Phase Angle", 4, 5536))
                ' Phase Angle BC is 5536 + 5 = 5541.
                s_DefaultChannels.Add(New Channel(5541, "V Phase Angle BC", "Phase BC Voltage Phase Angle", 5, 5536))
                ' Phase Angle CA is 5536 + 6 = 5542.
                s_DefaultChannels.Add(New Channel(5542, "V Phase Angle CA", "Phase CA Voltage Phase Angle", 6, 5536))
                ' Neutral is 5536 + 7 = 5543, the last child; codes 8 to 12 are not listed for
                ' phase angle. Its statistics copy is 268440999.
                s_DefaultChannels.Add(New Channel(5543, "V Phase Angle N", "Neutral Voltage Phase Angle", 7, 5536))

                's V Harmonic Group
                s_DefaultChannels.Add(New Channel(5888, "V Harmonic Group", "Voltage Harmonic Group", 112, 4096))
                ' These are children of 5888, where 5888 - 4096 = 1792 and 1792 / 16 = 112. The
                ' groups 9984 and 14080 use the same offset of 1792 under their roots.
                s_DefaultChannels.Add(New Channel(5889, "V Harmonic Group A", "Phase A Voltage Harmonic Group", 1, 5888))
                ' Harmonic Group B is 5888 + 2 = 5890.
                s_DefaultChannels.Add(New Channel(5890, "V Harmonic Group B", "Phase B Voltage Harmonic Group", 2, 5888))
                ' Harmonic Group C is 5888 + 3 = 5891.
                s_DefaultChannels.Add(New Channel(5891, "V Harmonic Group C", "Phase C Voltage Harmonic Group", 3, 5888))
                s_DefaultChannels.Add(New Channel(5892, "V Harmonic Group AB", "Phase AB Voltage Harmonic Group", 4, 5888))
                ' Harmonic Group BC is 5888 + 5 = 5893.
                s_DefaultChannels.Add(New Channel(5893, "V Harmonic Group BC", "Phase BC Voltage Harmonic Group", 5, 5888))
                s_DefaultChannels.Add(New Channel(5894, "V Harmonic Group CA", "Phase CA Voltage Harmonic Group", 6, 5888))
                ' Harmonic Group N is 5888 + 7 = 5895.
                s_DefaultChannels.Add(New Channel(5895, "V Harmonic Group N", "Neutral Voltage Harmonic Group", 7, 5888))

                ' Residual is 5888 + 8 = 5896. The blank line above does not split the group;
                ' parentID 5888 still ties it to the group.
                s_DefaultChannels.Add(New Channel(5896, "V Harmonic Group R", "Residual Voltage Harmonic Group", 8, 5888))
                ' Net is 5888 + 9 = 5897. ID 5898, the All slot, is not used.
                s_DefaultChannels.Add(New Channel(5897, "V Harmonic Group Net", "Net Voltage Harmonic Group", 9, 5888))
                ' Avg LN is 5888 + 11 = 5899.
                s_DefaultChannels.Add(New Channel(5899, "V Harmonic Group Avg LN", "Avg LN Voltage Harmonic Group", 11, 5888))
                ' Avg LL is 5888 + 12 = 5900.
                s_DefaultChannels.Add(New Channel(5900, "V Harmonic Group Avg LL", "Avg LL Voltage Harmonic Group", 12, 5888))
                'Interharmonic groups
                's V Interharmonic Group
                s_DefaultChannels.Add(New Channel(5904, "V Interharmonic Group", "Voltage Interharmonic Group", 113, 4096))
                ' Here 6400 is added between 5904 and 5905. A reader that walks the list in order
                ' sees this group before the interharmonic children.
                s_DefaultChannels.Add(New Channel(6400, "V Harmonic Group (%)", "Voltage Harmonic Group (%)", 2, 4096))
                ' These are children of 6400. The offset 6400 - 4096 = 2304 would give 144 by the
                ' /16 rule, but this percent group carries rank 2. Its children still take 6400 +
                ' rank. The current group 10496 sits at the same offset of 2304.
                s_DefaultChannels.Add(New Channel(6401, "V Harmonic Group (%) A", "Phase A Voltage Harmonic Group (%)", 1, 6400))
                ' Percent group B is 6400 + 2 = 6402.
                s_DefaultChannels.Add(New Channel(6402, "V Harmonic Group (%) B", "Phase B Voltage Harmonic Group (%)", 2, 6400))
                ' Percent group C is 6400 + 3 = 6403.
                s_DefaultChannels.Add(New Channel(6403, "V Harmonic Group (%) C", "Phase C Voltage Harmonic Group (%)", 3, 6400))
                s_DefaultChannels.Add(New Channel(6404, "V Harmonic Group (%) AB", "Phase AB Voltage Harmonic Group (%)", 4, 6400))
                ' Percent group BC is 6400 + 5 = 6405.
                s_DefaultChannels.Add(New Channel(6405, "V Harmonic Group (%) BC", "Phase BC Voltage Harmonic Group (%)", 5, 6400))
                ' Percent group CA is 6400 + 6 = 6406.
                s_DefaultChannels.Add(New Channel(6406, "V Harmonic Group (%) CA", "Phase CA Voltage Harmonic Group (%)", 6, 6400))
                ' Percent group N is 6400 + 7 = 6407, the last child of 6400.
                s_DefaultChannels.Add(New Channel(6407, "V Harmonic Group (%) N", "Neutral Voltage Harmonic Group (%)", 7, 6400))


                ' These are children of 5904, the interharmonic group above, where 5904 - 4096 =
                ' 1808 and 1808 / 16 = 113. They are tied to it through parentID 5904, so A is
                ' 5904 + 1 = 5905.
                s_DefaultChannels.Add(New Channel(5905, "V Interharmonic Group A", "Phase A Voltage Interharmonic Group", 1, 5904))
                ' Interharmonic Group B is 5904 + 2 = 5906.
                s_DefaultChannels.Add(New Channel(5906, "V Interharmonic Group B", "Phase B Voltage Interharmonic Group", 2, 5904))
                ' Interharmonic Group C is 5904 + 3 = 5907.
                s_DefaultChannels.Add(New Channel(5907, "V Interharmonic Group C", "Phase C Voltage Interharmonic Group", 3, 5904))
                s_DefaultChannels.Add(New Channel(5908, "V Interharmonic Group AB", "Phase AB Voltage Interharmonic Group", 4, 5904))
                ' Interharmonic Group BC is 5904 + 5 = 5909.
                s_DefaultChannels.Add(New Channel(5909, "V Interharmonic Group BC", "Phase BC Voltage Interharmonic Group", 5, 5904))
                s_DefaultChannels.Add(New Channel(5910, "V Interharmonic Group CA", "Phase CA Voltage Interharmonic Group", 6, 5904))
                ' Interharmonic Group N is 5904 + 7 = 5911.
                s_DefaultChannels.Add(New Channel(5911, "V Interharmonic Group N", "Neutral Voltage Interharmonic Group", 7, 5904))
                ' Residual is 5904 + 8 = 5912.
                s_DefaultChannels.Add(New Channel(5912, "V Interharmonic Group R", "Residual Voltage Interharmonic Group", 8, 5904))
                ' Net is 5904 + 9 = 5913, after which the All slot 5914 is skipped.
                s_DefaultChannels.Add(New Channel(5913, "V Interharmonic Group Net", "Net Voltage Interharmonic Group", 9, 5904))
                ' Avg LN is 5904 + 11 = 5915.
                s_DefaultChannels.Add(New Channel(5915, "V Interharmonic Group Avg LN", "Avg LN Voltage Interharmonic Group", 11, 5904))
                ' Avg LL is 5904 + 12 = 5916.
                s_DefaultChannels.Add(New Channel(5916, "V Interharmonic Group Avg LL", "Avg LL Voltage Interharmonic Group", 12, 5904))
                'Interharmonic group percent
                s_DefaultChannels.Add(New Channel(6416, "V Interharmonic Group (%)", "Voltage Spectrum (%)", 2, 4096))
                ' Percent interharmonic A is 6416 + 1 = 6417.
                s_DefaultChannels.Add(New Channel(6417, "V Interharmonic Group (%) A", "Phase A Voltage Harmonic Group (%)", 1, 6416))
                ' Percent interharmonic B is 6416 + 2 = 6418.
                s_DefaultChannels.Add(New Channel(6418, "V Interharmonic Group (%) B", "Phase B Voltage Harmonic Group (%)", 2, 6416))
                s_DefaultChannels.Add(New Channel(6419, "V Interharmonic Group (%) C", "Phase C Voltage Harmonic Group (%)", 3, 6416))
                ' Percent interharmonic AB is 6416 + 4 = 6420.
                s_DefaultChannels.Add(New Channel(6420, "V Interharmonic Group (%) AB", "Phase AB Voltage Harmonic Group (%)", 4, 6416))
                s_DefaultChannels.Add(New Channel(6421, "V Interharmonic Group (%) BC", "Phase BC Voltage Harmonic Group (%)", 5, 6416))
                ' Percent interharmonic CA is 6416 + 6 = 6422.
                s_DefaultChannels.Add(New Channel(6422, "V Interharmonic Group (%) CA", "Phase CA Voltage Harmonic Group (%)", 6, 6416))
                ' Percent interharmonic N is 6416 + 7 = 6423.
                s_DefaultChannels.Add(New Channel(6423, "V Interharmonic Group (%) N", "Neutral Voltage Harmonic Group (%)", 7, 6416))


                ' V Freq Change Rate
                s_DefaultChannels.Add(New Channel(5920, "V Freq Change Rate", "Voltage Frequency Rate of Change", 114, 4096))

                ' V DC
                s_DefaultChannels.Add(New Channel(5936, "V DC", "DC Voltage", 115, 4096))
                ' These are children of 5936, where 5936 - 4096 = 1840 and 1840 / 16 = 115. The
                ' frequency rate group 5920 just above takes 1824 / 16 = 114 and has no children.
                ' The current DC group 10032 uses the same offset of 1840.
                s_DefaultChannels.Add(New Channel(5937, "V DC A", "Phase A DC Voltage", 1, 5936))
                ' DC B is 5936 + 2 = 5938.
                s_DefaultChannels.Add(New Channel(5938, "V DC B", "Phase B DC Voltage", 2, 5936))
                ' DC C is 5936 + 3 = 5939.
                s_DefaultChannels.Add(New Channel(5939, "V DC C", "Phase C DC Voltage", 3, 5936))
                s_DefaultChannels.Add(New Channel(5940, "V DC AB", "Phase AB DC Voltage", 4, 5936))
                ' DC BC is 5936 + 5 = 5941.
                s_DefaultChannels.Add(New Channel(5941, "V DC BC", "Phase BC DC Voltage", 5, 5936))
                s_DefaultChannels.Add(New Channel(5942, "V DC CA", "Phase CA DC Voltage", 6, 5936))
                ' DC N is 5936 + 7 = 5943.
                s_DefaultChannels.Add(New Channel(5943, "V DC N", "Neutral DC Voltage", 7, 5936))
                ' DC R is 5936 + 8 = 5944.
                s_DefaultChannels.Add(New Channel(5944, "V DC R", "Residual DC Voltage", 8, 5936))
                ' DC Net is 5936 + 9 = 5945.
                s_DefaultChannels.Add(New Channel(5945, "V DC Net", "Net DC Voltage", 9, 5936))
                ' DC Avg LN is 5936 + 11 = 5947, skipping the All slot 5946.
                s_DefaultChannels.Add(New Channel(5947, "V DC Avg LN", "Avg LN DC Voltage", 11, 5936))
                ' DC Avg LL is 5936 + 12 = 5948. Its statistics copy is 268441404.
                s_DefaultChannels.Add(New Channel(5948, "V DC Avg LL", "Avg LL DC Voltage", 12, 5936))

                's V RMS 200ms
                s_DefaultChannels.Add(New Channel(5952, "V RMS 200ms", "RMS Voltage 200ms", 116, 4096))
                ' These are children of 5952, where 5952 - 4096 = 1856 and 1856 / 16 = 116. The
                ' current counterpart is 10048, with the same rank 116.
                s_DefaultChannels.Add(New Channel(5953, "V RMS 200ms A", "Phase A RMS Voltage 200ms", 1, 5952))
                ' 200ms B is 5952 + 2 = 5954.
                s_DefaultChannels.Add(New Channel(5954, "V RMS 200ms B", "Phase B RMS Voltage 200ms", 2, 5952))
                ' 200ms C is 5952 + 3 = 5955.
                s_DefaultChannels.Add(New Channel(5955, "V RMS 200ms C", "Phase C RMS Voltage 200ms", 3, 5952))
                s_DefaultChannels.Add(New Channel(5956, "V RMS 200ms AB", "Phase AB RMS Voltage 200ms", 4, 5952))
                ' 200ms BC is 5952 + 5 = 5957.
                s_DefaultChannels.Add(New Channel(5957, "V RMS 200ms BC", "Phase BC RMS Voltage 200ms", 5, 5952))
                s_DefaultChannels.Add(New Channel(5958, "V RMS 200ms CA", "Phase CA RMS Voltage 200ms", 6, 5952))
                ' 200ms N is 5952 + 7 = 5959.
                s_DefaultChannels.Add(New Channel(5959, "V RMS 200ms N", "Neutral RMS Voltage 200ms", 7, 5952))
                ' 200ms R is 5952 + 8 = 5960.
                s_DefaultChannels.Add(New Channel(5960, "V RMS 200ms R", "Residual RMS Voltage 200ms", 8, 5952))
                ' 200ms Net is 5952 + 9 = 5961, and 5962 is left empty.
                s_DefaultChannels.Add(New Channel(5961, "V RMS 200ms Net", "Net RMS Voltage 200ms", 9, 5952))
                ' 200ms Avg LN is 5952 + 11 = 5963.
                s_DefaultChannels.Add(New Channel(5963, "V RMS 200ms Avg LN", "Avg LN RMS Voltage 200ms", 11, 5952))
                ' 200ms Avg LL is 5952 + 12 = 5964.
                s_DefaultChannels.Add(New Channel(5964, "V RMS 200ms Avg LL", "Avg LL RMS Voltage 200ms", 12, 5952))

                ' 5968 - 4096 = 1872, but this percent group carries rank 2 instead of 117. The
                ' groups 10064 for current and 14160 for power use the same offset of 1872. Its
                ' children are 5968 + rank.
                s_DefaultChannels.Add(New Channel(5968, "V Spectrum (%)", "Voltage Spectrum (%)", 2, 4096))
                ' Spectrum percent A is 5968 + 1 = 5969.
                s_DefaultChannels.Add(New Channel(5969, "V Spectrum (%) A", "Phase A Voltage Spectrum (%)", 1, 5968))
                ' Spectrum percent B is 5968 + 2 = 5970.
                s_DefaultChannels.Add(New Channel(5970, "V Spectrum (%) B", "Phase B Voltage Spectrum (%)", 2, 5968))
                s_DefaultChannels.Add(New Channel(5971, "V Spectrum (%) C", "Phase C Voltage Spectrum (%)", 3, 5968))
                ' Spectrum percent AB is 5968 + 4 = 5972.
                s_DefaultChannels.Add(New Channel(5972, "V Spectrum (%) AB", "Phase AB Voltage Spectrum (%)", 4, 5968))
                s_DefaultChannels.Add(New Channel(5973, "V Spectrum (%) BC", "Phase BC Voltage Spectrum (%)", 5, 5968))
                ' Spectrum percent CA is 5968 + 6 = 5974.
                s_DefaultChannels.Add(New Channel(5974, "V Spectrum (%) CA", "Phase CA Voltage Spectrum (%)", 6, 5968))
                ' Spectrum percent N is 5968 + 7 = 5975, the last voltage entry before the current
                ' root 8192.
                s_DefaultChannels.Add(New Channel(5975, "V Spectrum (%) N", "Neutral Voltage Spectrum (%)", 7, 5968))

                ' Current channels
                s_DefaultChannels.Add(New Channel(8192, "I", "Current (Amps)", 2, 0))
                'Current Waveform
                s_DefaultChannels.Add(New Channel(8208, "I Waveform", "Current Waveform", 1, 8192))
                ' Under the current root 8192, the groups keep the voltage offsets: waveform at
                ' +16 with rank 1, spectrum at +32, and so on. Current groups list no AB, BC or CA
                ' children, so after C (8211) the next entry is N at 8208 + 7 = 8215.
                s_DefaultChannels.Add(New Channel(8209, "I Waveform A", "Phase A Current Waveform", 1, 8208))
                ' Current waveform B is 8208 + 2 = 8210. The statistics loop gives it 268443666,
                ' with parent 268443664.
                s_DefaultChannels.Add(New Channel(8210, "I Waveform B", "Phase B Current Waveform", 2, 8208))
                ' Current waveform C is 8208 + 3 = 8211.
                s_DefaultChannels.Add(New Channel(8211, "I Waveform C", "Phase C Current Waveform", 3, 8208))
                s_DefaultChannels.Add(New Channel(8215, "I Waveform N", "Neutral Current Waveform", 7, 8208))
                ' Residual current waveform is 8208 + 8 = 8216.
                s_DefaultChannels.Add(New Channel(8216, "I Waveform R", "Residual Current Waveform", 8, 8208))
                ' Net current waveform is 8208 + 9 = 8217.
                s_DefaultChannels.Add(New Channel(8217, "I Waveform Net", "Net Current Waveform", 9, 8208))
                ' All is 8208 + 10 = 8218. Current groups have All entries, which the matching
                ' voltage groups do not.
                s_DefaultChannels.Add(New Channel(8218, "I Waveform All", "All Phase Current Waveform", 10, 8208))
                ' Current Spectrum
                s_DefaultChannels.Add(New Channel(8224, "I Spectrum", "Current Spectrum", 2, 8192))
                ' 8224 - 8192 = 32, and 32 / 16 = 2, giving rank 2. The children run from 8225 to
                ' 8234.
                s_DefaultChannels.Add(New Channel(8225, "I Spectrum A", "Phase A Current Spectrum", 1, 8224))
                ' Current spectrum B is 8224 + 2 = 8226.
                s_DefaultChannels.Add(New Channel(8226, "I Spectrum B", "Phase B Current Spectrum", 2, 8224))
                ' Current spectrum C is 8224 + 3 = 8227.
                s_DefaultChannels.Add(New Channel(8227, "I Spectrum C", "Phase C Current Spectrum", 3, 8224))
                ' Neutral is 8224 + 7 = 8231, so 8228 to 8230 are empty.
                s_DefaultChannels.Add(New Channel(8231, "I Spectrum N", "Neutral Current Spectrum", 7, 8224))
                s_DefaultChannels.Add(New Channel(8232, "I Spectrum R", "Residual Current Spectrum", 8, 8224))
                ' Net is 8224 + 9 = 8233.
                s_DefaultChannels.Add(New Channel(8233, "I Spectrum Net", "Net Current Spectrum", 9, 8224))
                ' All is 8224 + 10 = 8234. This group has no Avg LN entry.
                s_DefaultChannels.Add(New Channel(8234, "I Spectrum All", "All Phase Current Spectrum", 10, 8224))
                ' Current Peak
                s_DefaultChannels.Add(New Channel(8240, "I Peak", "Peak Current", 3, 8192))
                ' 8240 - 8192 = 48, and 48 / 16 = 3, giving rank 3. The children run from 8241 to
                ' 8250.
                s_DefaultChannels.Add(New Channel(8241, "I Peak A", "Phase A Peak Current", 1, 8240))
                ' Peak B is 8240 + 2 = 8242.
                s_DefaultChannels.Add(New Channel(8242, "I Peak B", "Phase B Peak Current", 2, 8240))
                ' Peak C is 8240 + 3 = 8243.
                s_DefaultChannels.Add(New Channel(8243, "I Peak C", "Phase C Peak Current", 3, 8240))
                ' Peak N is 8240 + 7 = 8247.
                s_DefaultChannels.Add(New Channel(8247, "I Peak N", "Neutral Peak Current", 7, 8240))
                s_DefaultChannels.Add(New Channel(8248, "I Peak R", "Residual Peak Current", 8, 8240))
                ' Peak Net is 8240 + 9 = 8249.
                s_DefaultChannels.Add(New Channel(8249, "I Peak Net", "Net Peak Current", 9, 8240))
                ' Peak All is 8240 + 10 = 8250, the last peak current child.
                s_DefaultChannels.Add(New Channel(8250, "I Peak All", "All Phase Peak Current", 10, 8240))
                ' Current RMS
                s_DefaultChannels.Add(New Channel(8256, "I RMS", "RMS Current", 4, 8192))
                ' 8256 - 8192 = 64, and 64 / 16 = 4, giving rank 4. Avg LN is 8256 + 11 = 8267. No
                ' Avg LL is listed for current.
                s_DefaultChannels.Add(New Channel(8257, "I RMS A", "Phase A RMS Current", 1, 8256))
                ' RMS B is 8256 + 2 = 8258.
                s_DefaultChannels.Add(New Channel(8258, "I RMS B", "Phase B RMS Current", 2, 8256))
                ' RMS C is 8256 + 3 = 8259.
                s_DefaultChannels.Add(New Channel(8259, "I RMS C", "Phase C RMS Current", 3, 8256))
                ' RMS N is 8256 + 7 = 8263.
                s_DefaultChannels.Add(New Channel(8263, "I RMS N", "Neutral RMS Current", 7, 8256))
                s_DefaultChannels.Add(New Channel(8264, "I RMS R", "Residual RMS Current", 8, 8256))
                ' RMS Net is 8256 + 9 = 8265.
                s_DefaultChannels.Add(New Channel(8265, "I RMS Net", "Net RMS Current", 9, 8256))
                ' RMS All is 8256 + 10 = 8266.
                s_DefaultChannels.Add(New Channel(8266, "I RMS All", "All Phase RMS Current", 10, 8256))
                s_DefaultChannels.Add(New Channel(8267, "I RMS Avg LN", "Avg LN RMS Current", 11, 8256))
                ' Current Harmonic RMS
                s_DefaultChannels.Add(New Channel(8272, "I HRMS", "Harmonic RMS Current", 5, 8192))
                ' 8272 - 8192 = 80, and 80 / 16 = 5, giving rank 5. The children run from 8273 to
                ' 8283.
                s_DefaultChannels.Add(New Channel(8273, "I HRMS A", "Phase A Harmonic RMS Current", 1, 8272))
                ' HRMS B is 8272 + 2 = 8274.
                s_DefaultChannels.Add(New Channel(8274, "I HRMS B", "Phase B Harmonic RMS Current", 2, 8272))
                ' HRMS C is 8272 + 3 = 8275.
                s_DefaultChannels.Add(New Channel(8275, "I HRMS C", "Phase C Harmonic RMS Current", 3, 8272))
                ' HRMS N is 8272 + 7 = 8279.
                s_DefaultChannels.Add(New Channel(8279, "I HRMS N", "Neutral Harmonic RMS Current", 7, 8272))
                s_DefaultChannels.Add(New Channel(8280, "I HRMS R", "Residual Harmonic RMS Current", 8, 8272))
                ' HRMS Net is 8272 + 9 = 8281.
                s_DefaultChannels.Add(New Channel(8281, "I HRMS Net", "Net Harmonic RMS Current", 9, 8272))
                ' HRMS All is 8272 + 10 = 8282.
                s_DefaultChannels.Add(New Channel(8282, "I HRMS All", "All Phase Harmonic RMS Current", 10, 8272))
                ' HRMS Avg LN is 8272 + 11 = 8283.
                s_DefaultChannels.Add(New Channel(8283, "I HRMS Avg LN", "Avg LN Harmonic RMS Current", 11, 8272))
                ' I THD
                s_DefaultChannels.Add(New Channel(8288, "I THD", "Current Total Harmonic Distortion", 6, 8192))
                ' 8288 - 8192 = 96, and 96 / 16 = 6, giving rank 6. The children run from 8289 to
                ' 8299.
                s_DefaultChannels.Add(New Channel(8289, "I THD A", "Phase A Current Total Harmonic Distortion", 1, 8288))
                ' THD B is 8288 + 2 = 8290.
                s_DefaultChannels.Add(New Channel(8290, "I THD B", "Phase B Current Total Harmonic Distortion", 2, 8288))
                ' THD C is 8288 + 3 = 8291.
                s_DefaultChannels.Add(New Channel(8291, "I THD C", "Phase C Current Total Harmonic Distortion", 3, 8288))
                ' THD N is 8288 + 7 = 8295.
                s_DefaultChannels.Add(New Channel(8295, "I THD N", "Neutral Current Total Harmonic Distortion", 7, 8288))
                s_DefaultChannels.Add(New Channel(8296, "I THD R", "Residual Current Total Harmonic Distortion", 8, 8288))
                ' THD Net is 8288 + 9 = 8297.
                s_DefaultChannels.Add(New Channel(8297, "I THD Net", "Net Current Total Harmonic Distortion", 9, 8288))
                ' THD All is 8288 + 10 = 8298.
                s_DefaultChannels.Add(New Channel(8298, "I THD All", "All Phase Current Total Harmonic Distortion", 10, 8288))
                s_DefaultChannels.Add(New Channel(8299, "I THD Avg LN", "Avg LN Current Total Harmonic Distortion", 11, 8288))
                ' Current ETHD
                s_DefaultChannels.Add(New Channel(8304, "I ETHD", "Current Even Harmonic Distortion", 7, 8192))
                ' 8304 - 8192 = 112, and 112 / 16 = 7, giving rank 7. The children run from 8305
                ' to 8315.
                s_DefaultChannels.Add(New Channel(8305, "I ETHD A", "Phase A Current Even Harmonic Distortion", 1, 8304))
                ' ETHD B is 8304 + 2 = 8306.
                s_DefaultChannels.Add(New Channel(8306, "I ETHD B", "Phase B Current Even Harmonic Distortion", 2, 8304))
                ' ETHD C is 8304 + 3 = 8307.
                s_DefaultChannels.Add(New Channel(8307, "I ETHD C", "Phase C Current Even Harmonic Distortion", 3, 8304))
                ' ETHD N is 8304 + 7 = 8311.
                s_DefaultChannels.Add(New Channel(8311, "I ETHD N", "Neutral Current Even Harmonic Distortion", 7, 8304))
                s_DefaultChannels.Add(New Channel(8312, "I ETHD R", "Residual Current Even Harmonic Distortion", 8, 8304))
                ' ETHD Net is 8304 + 9 = 8313.
                s_DefaultChannels.Add(New Channel(8313, "I ETHD Net", "Net Current Even Harmonic Distortion", 9, 8304))
                ' ETHD All is 8304 + 10 = 8314.
                s_DefaultChannels.Add(New Channel(8314, "I ETHD All", "All Phase Current Even Harmonic Distortion", 10, 8304))
                s_DefaultChannels.Add(New Channel(8315, "I ETHD Avg LN", "Avg LN Current Even Harmonic Distortion", 11, 8304))
                ' Current OTHD
                s_DefaultChannels.Add(New Channel(8320, "I OTHD", "Current Odd Harmonic Distortion", 8, 8192))
                ' 8320 - 8192 = 128, and 128 / 16 = 8, giving rank 8. The children run from 8321
                ' to 8331.
                s_DefaultChannels.Add(New Channel(8321, "I OTHD A", "Phase A Current Odd Harmonic Distortion", 1, 8320))
                ' OTHD B is 8320 + 2 = 8322.
                s_DefaultChannels.Add(New Channel(8322, "I OTHD B", "Phase B Current Odd Harmonic Distortion", 2, 8320))
                ' OTHD C is 8320 + 3 = 8323.
                s_DefaultChannels.Add(New Channel(8323, "I OTHD C", "Phase C Current Odd Harmonic Distortion", 3, 8320))
                ' OTHD N is 8320 + 7 = 8327.
                s_DefaultChannels.Add(New Channel(8327, "I OTHD N", "Neutral Current Odd Harmonic Distortion", 7, 8320))
                s_DefaultChannels.Add(New Channel(8328, "I OTHD R", "Residual Current Odd Harmonic Distortion", 8, 8320))
                ' OTHD Net is 8320 + 9 = 8329.
                s_DefaultChannels.Add(New Channel(8329, "I OTHD Net", "Net Current Odd Harmonic Distortion", 9, 8320))
                ' OTHD All is 8320 + 10 = 8330.
                s_DefaultChannels.Add(New Channel(8330, "I OTHD All", "All Phase Current Odd Harmonic Distortion", 10, 8320))
                s_DefaultChannels.Add(New Channel(8331, "I OTHD Avg LN", "Avg LN Current Odd Harmonic Distortion", 11, 8320))
                ' Current CF
                s_DefaultChannels.Add(New Channel(8352, "I CF", "Current Crest Factor", 10, 8192))
                ' 8352 - 8192 = 160, and 160 / 16 = 10, giving rank 10. No current group uses the
                ' frequency offset of 144.
                s_DefaultChannels.Add(New Channel(8353, "I CF A", "Phase A Current Crest Factor", 1, 8352))
                ' CF B is 8352 + 2 = 8354.
                s_DefaultChannels.Add(New Channel(8354, "I CF B", "Phase B Current Crest Factor", 2, 8352))
                ' CF C is 8352 + 3 = 8355.
                s_DefaultChannels.Add(New Channel(8355, "I CF C", "Phase C Current Crest Factor", 3, 8352))
                ' CF N is 8352 + 7 = 8359.
                s_DefaultChannels.Add(New Channel(8359, "I CF N", "Neutral Current Crest Factor", 7, 8352))
                s_DefaultChannels.Add(New Channel(8360, "I CF R", "Residual Current Crest Factor", 8, 8352))
                ' CF Net is 8352 + 9 = 8361.
                s_DefaultChannels.Add(New Channel(8361, "I CF Net", "Net Current Crest Factor", 9, 8352))
                ' CF All is 8352 + 10 = 8362.
                s_DefaultChannels.Add(New Channel(8362, "I CF All", "All Phase Current Crest Factor", 10, 8352))
                ' CF Avg LN is 8352 + 11 = 8363.
                s_DefaultChannels.Add(New Channel(8363, "I CF Avg LN", "Avg LN Current Crest Factor", 11, 8352))
                ' Current FF
                s_DefaultChannels.Add(New Channel(8368, "I FF", "Current Form Factor", 11, 8192))
                ' 8368 - 8192 = 176, and 176 / 16 = 11, giving rank 11. The children run from 8369
                ' to 8379.
                s_DefaultChannels.Add(New Channel(8369, "I FF A", "Phase A Current Form Factor", 1, 8368))
                ' FF B is 8368 + 2 = 8370.
                s_DefaultChannels.Add(New Channel(8370, "I FF B", "Phase B Current Form Factor", 2, 8368))
                ' FF C is 8368 + 3 = 8371.
                s_DefaultChannels.Add(New Channel(8371, "I FF C", "Phase C Current Form Factor", 3, 8368))
                ' FF N is 8368 + 7 = 8375.
                s_DefaultChannels.Add(New Channel(8375, "I FF N", "Neutral Current Form Factor", 7, 8368))
                s_DefaultChannels.Add(New Channel(8376, "I FF R", "Residual Current Form Factor", 8, 8368))
                ' FF Net is 8368 + 9 = 8377.
                s_DefaultChannels.Add(New Channel(8377, "I FF Net", "Net Current Form Factor", 9, 8368))
                ' FF All is 8368 + 10 = 8378.
                s_DefaultChannels.Add(New Channel(8378, "I FF All", "All Phase Current Form Factor", 10, 8368))
                s_DefaultChannels.Add(New Channel(8379, "I FF Avg LN", "Avg LN Current Form Factor", 11, 8368))

                ' I AS
                s_DefaultChannels.Add(New Channel(8384, "I AS", "Current Arithmetic Sum", 12, 8192))
                ' 8384 - 8192 = 192, and 192 / 16 = 12, giving rank 12. The children run from 8385
                ' to 8395.
                s_DefaultChannels.Add(New Channel(8385, "I AS A", "Phase A Current Arithmetic Sum", 1, 8384))
                ' AS B is 8384 + 2 = 8386.
                s_DefaultChannels.Add(New Channel(8386, "I AS B", "Phase B Current Arithmetic Sum", 2, 8384))
                ' AS C is 8384 + 3 = 8387.
                s_DefaultChannels.Add(New Channel(8387, "I AS C", "Phase C Current Arithmetic Sum", 3, 8384))
                ' AS N is 8384 + 7 = 8391.
                s_DefaultChannels.Add(New Channel(8391, "I AS N", "Neutral Current Arithmetic Sum", 7, 8384))
                s_DefaultChannels.Add(New Channel(8392, "I AS R", "Residual Current Arithmetic Sum", 8, 8384))
                ' AS Net is 8384 + 9 = 8393.
                s_DefaultChannels.Add(New Channel(8393, "I AS Net", "Net Current Arithmetic Sum", 9, 8384))
                ' AS All is 8384 + 10 = 8394.
                s_DefaultChannels.Add(New Channel(8394, "I AS All", "All Phase Current Arithmetic Sum", 10, 8384))
                ' AS Avg LN is 8384 + 11 = 8395.
                s_DefaultChannels.Add(New Channel(8395, "I AS Avg LN", "Avg LN Current Arithmetic Sum", 11, 8384))
                ' I S0/S1
                s_DefaultChannels.Add(New Channel(8400, "I S0/S1", "Current Zero Sequence Unbalance", 13, 8192))

                ' 8400 - 8192 = 208, and 208 / 16 = 13, giving rank 13. Its only child, All, is
                ' 8400 + 10 = 8410.
                s_DefaultChannels.Add(New Channel(8410, "I S0/S1 All", "All Phase Current Zero Sequence Unbalance", 10, 8400))

                ' I S2/S1
                s_DefaultChannels.Add(New Channel(8416, "I S2/S1", "Current Negative Sequence Component Unbalance", 14, 8192))

                ' 8416 - 8192 = 224, and 224 / 16 = 14, giving rank 14. Its only child, All, is
                ' 8426.
                s_DefaultChannels.Add(New Channel(8426, "I S2/S1 All", "All Phase Current Negative Sequence Component Unbalance", 10, 8416))

                ' I SPOS
                s_DefaultChannels.Add(New Channel(8432, "I SPOS", "Current Positive Sequence Component", 15, 8192))

                ' 8432 - 8192 = 240, and 240 / 16 = 15, giving rank 15. Its only child, All, is
                ' 8442.
                s_DefaultChannels.Add(New Channel(8442, "I SPOS All", "All Phase Current Positive Sequence Component", 10, 8432))
                ' I Current Telephone Influence Factor
                s_DefaultChannels.Add(New Channel(8448, "I TIF", "Current Telephone Influence Factor", 16, 8192))
                ' 8448 - 8192 = 256, and 256 / 16 = 16, giving rank 16. After N at 8455 come R at
                ' 8456, Net at 8457 and Avg LN at 8459.
                s_DefaultChannels.Add(New Channel(8449, "I TIF A", "Phase A Current Telephone Influence Factor", 1, 8448))
                ' TIF B is 8448 + 2 = 8450.
                s_DefaultChannels.Add(New Channel(8450, "I TIF B", "Phase B Current Telephone Influence Factor", 2, 8448))
                ' TIF C is 8448 + 3 = 8451.
                s_DefaultChannels.Add(New Channel(8451, "I TIF C", "Phase C Current Telephone Influence Factor", 3, 8448))
                ' Neutral is 8448 + 7 = 8455, leaving 8452 to 8454 unused.
                s_DefaultChannels.Add(New Channel(8455, "I TIF N", "Neutral Current Telephone Influence Factor", 7, 8448))
                s_DefaultChannels.Add(New Channel(8456, "I TIF R", "Residual Current Telephone Influence Factor", 8, 8448))
                ' TIF Net is 8448 + 9 = 8457.
                s_DefaultChannels.Add(New Channel(8457, "I TIF Net", "Net Current Telephone Influence Factor", 9, 8448))
                ' There is no All child here, so 8458 stays empty before Avg LN.
                s_DefaultChannels.Add(New Channel(8459, "I TIF Avg LN", "Avg LN Current Telephone Influence Factor", 11, 8448))
                ' 8560 - 8192 = 368, and 368 / 16 = 23, giving rank 23. This matches the voltage
                ' group 4464. All is 8570.
                s_DefaultChannels.Add(New Channel(8560, "I SNEG", "Current Negative Sequence Component", 23, 8192))
                ' In the statistics pass this entry becomes 268444026, with parent 268435456 +
                ' 8560 = 268444016.
                s_DefaultChannels.Add(New Channel(8570, "I SNEG All", "All Phase Current Negative Sequence Component", 10, 8560))
                ' 8576 - 8192 = 384, and 384 / 16 = 24, giving rank 24. Its only child, All, is
                ' 8586.
                s_DefaultChannels.Add(New Channel(8576, "I ZERO", "Current Zero Sequence Component", 24, 8192))

                ' The copy of this All entry becomes 268444042, with parent 268444032.
                s_DefaultChannels.Add(New Channel(8586, "I ZERO All", "All Phase Current Zero Sequence Component", 10, 8576))

                ' I TIF normalized to RMS

                s_DefaultChannels.Add(New Channel(8624, "I TIF RMS", "Current TIF Normalized to RMS", 25, 8192))
                ' These are children of 8624, which sits at offset 432 like the voltage group
                ' 4528. Each child is 8624 + rank, so A is 8625 and Avg LN is 8635.
                s_DefaultChannels.Add(New Channel(8625, "I TIF RMS A", "Phase A Current TIF Normalized to RMS", 1, 8624))
                ' The rank given to 8624 is 25, while its offset 432 / 16 = 27 is the rank of the
                ' voltage group 4528. Children still use 8624 + rank, so B is 8626.
                s_DefaultChannels.Add(New Channel(8626, "I TIF RMS B", "Phase B Current TIF Normalized to RMS", 2, 8624))
                ' TIF RMS C is 8624 + 3 = 8627.
                s_DefaultChannels.Add(New Channel(8627, "I TIF RMS C", "Phase C Current TIF Normalized to RMS", 3, 8624))
                ' TIF RMS N is 8624 + 7 = 8631.
                s_DefaultChannels.Add(New Channel(8631, "I TIF RMS N", "Neutral Current TIF Normalized to RMS", 7, 8624))
                s_DefaultChannels.Add(New Channel(8632, "I TIF RMS R", "Residual Current TIF Normalized to RMS", 8, 8624))
                ' TIF RMS Net is 8624 + 9 = 8633.
                s_DefaultChannels.Add(New Channel(8633, "I TIF RMS Net", "Net Current TIF Normalized to RMS", 9, 8624))
                ' Avg LN follows Net without an All entry, so 8634 is unused.
                s_DefaultChannels.Add(New Channel(8635, "I TIF RMS Avg LN", "Avg LN Current TIF Normalized to RMS", 11, 8624))

                ' IT
                s_DefaultChannels.Add(New Channel(8704, "IT", "Current/Time Weighted Product", 32, 8192))
                ' These are children of 8704, where 8704 - 8192 = 512 and 512 / 16 = 32, giving
                ' rank 32. All is 8714.
                s_DefaultChannels.Add(New Channel(8705, "IT A", "Phase A Current/Time Weighted Product", 1, 8704))
                ' IT B is 8704 + 2 = 8706.
                s_DefaultChannels.Add(New Channel(8706, "IT B", "Phase B Current/Time Weighted Product", 2, 8704))
                ' IT C is 8704 + 3 = 8707.
                s_DefaultChannels.Add(New Channel(8707, "IT C", "Phase C Current/Time Weighted Product", 3, 8704))
                ' IT N is 8704 + 7 = 8711.
                s_DefaultChannels.Add(New Channel(8711, "IT N", "Neutral Current/Time Weighted Product", 7, 8704))
                ' IT R is 8704 + 8 = 8712.
                s_DefaultChannels.Add(New Channel(8712, "IT R", "Residual Current/Time Weighted Product", 8, 8704))
                ' IT Net is 8704 + 9 = 8713.
                s_DefaultChannels.Add(New Channel(8713, "IT Net", "Net Current/Time Weighted Product", 9, 8704))
                s_DefaultChannels.Add(New Channel(8714, "IT All", "All Phase Current/Time Weighted Product", 10, 8704))

                ' Avg LN is 8704 + 11 = 8715.
                s_DefaultChannels.Add(New Channel(8715, "IT Avg LN", "Avg LN Current/Time Weighted Product", 11, 8704))
                ' I Demand
                s_DefaultChannels.Add(New Channel(8720, "I Demand", "Demand Interval RMS Current", 33, 8192))
                ' These are children of 8720, which is offset 528, 528 / 16 = 33. N is 8720 + 7 =
                ' 8727.
                s_DefaultChannels.Add(New Channel(8721, "I Demand A", "Phase A Demand Interval RMS Current", 1, 8720))
                ' Demand B is 8720 + 2 = 8722.
                s_DefaultChannels.Add(New Channel(8722, "I Demand B", "Phase B Demand Interval RMS Current", 2, 8720))
                ' Demand C is 8720 + 3 = 8723.
                s_DefaultChannels.Add(New Channel(8723, "I Demand C", "Phase C Demand Interval RMS Current", 3, 8720))
                s_DefaultChannels.Add(New Channel(8727, "I Demand N", "Neutral Current/Demand Interval RMS Current", 7, 8720))
                ' Demand R is 8720 + 8 = 8728.
                s_DefaultChannels.Add(New Channel(8728, "I Demand R", "Residual Current/I Demand", 8, 8720))
                ' Demand Net is 8720 + 9 = 8729.
                s_DefaultChannels.Add(New Channel(8729, "I Demand Net", "Net Current/Demand Interval RMS Current", 9, 8720))
                ' Demand All is 8720 + 10 = 8730.
                s_DefaultChannels.Add(New Channel(8730, "I Demand All", "All Phase Current/Demand Interval RMS Current", 10, 8720))
                ' This entry's name drops "Avg" but it uses code 11, so its ID is 8720 + 11 =
                ' 8731.
                s_DefaultChannels.Add(New Channel(8731, "I Demand LN", "Avg LN Current/Demand Interval RMS Current", 11, 8720))
                ' new derating current since V4.13
                s_DefaultChannels.Add(New Channel(8736, "ANSI TDF", "Transformer Derating Factor", 34, 8192))
                ' These are children of 8736, which is offset 544, 544 / 16 = 34. All is 8746 and
                ' Avg LN is 8747.
                s_DefaultChannels.Add(New Channel(8737, "ANSI TDF A", "Phase A Transformer Derating Factor", 1, 8736))
                ' TDF B is 8736 + 2 = 8738.
                s_DefaultChannels.Add(New Channel(8738, "ANSI TDF B", "Phase B Transformer Derating Factor", 2, 8736))
                ' TDF C is 8736 + 3 = 8739.
                s_DefaultChannels.Add(New Channel(8739, "ANSI TDF C", "Phase C Transformer Derating Factor", 3, 8736))
                ' TDF N is 8736 + 7 = 8743. R and Net are not listed, so 8744 and 8745 are unused.
                s_DefaultChannels.Add(New Channel(8743, "ANSI TDF N", "Neutral Transformer Derating Factor", 7, 8736))
                s_DefaultChannels.Add(New Channel(8746, "ANSI TDF All", "All Phase Transformer Derating Factor", 10, 8736))
                s_DefaultChannels.Add(New Channel(8747, "ANSI TDF Avg LN", "Avg LN Transformer Derating Factor", 11, 8736))
                ' 8752 is offset 560, and 560 / 16 = 35, giving rank 35. The children run from
                ' 8753 to 8763.
                s_DefaultChannels.Add(New Channel(8752, "K Factor", "Transformer K Factor", 35, 8192))
                ' K Factor A is 8752 + 1 = 8753.
                s_DefaultChannels.Add(New Channel(8753, "K Factor A", "Phase A Transformer K Factor", 1, 8752))
                ' K Factor B is 8752 + 2 = 8754.
                s_DefaultChannels.Add(New Channel(8754, "K Factor B", "Phase B Transformer K Factor", 2, 8752))
                s_DefaultChannels.Add(New Channel(8755, "K Factor C", "Phase C Transformer K Factor", 3, 8752))
                ' K Factor N is 8752 + 7 = 8759.
                s_DefaultChannels.Add(New Channel(8759, "K Factor N", "Neutral Transformer K Factor", 7, 8752))
                ' K Factor All is 8752 + 10 = 8762, after the unused 8760 and 8761.
                s_DefaultChannels.Add(New Channel(8762, "K Factor All", "All Phase Transformer K Factor", 10, 8752))
                ' K Factor Avg LN is 8752 + 11 = 8763.
                s_DefaultChannels.Add(New Channel(8763, "K Factor Avg LN", "Avg LN Transformer K Factor", 11, 8752))

                ' 8768 is offset 576, and 576 / 16 = 36, giving rank 36. Only A to C, All and Avg
                ' LN are listed, so the entries are 8769 to 8771, 8778 and 8779.
                s_DefaultChannels.Add(New Channel(8768, "TDD", "Total Demand Distortion", 36, 8192))
                ' TDD A is 8768 + 1 = 8769.
                s_DefaultChannels.Add(New Channel(8769, "TDD A", "Phase A Total Demand Distortion", 1, 8768))
                ' TDD B is 8768 + 2 = 8770.
                s_DefaultChannels.Add(New Channel(8770, "TDD B", "Phase B Total Demand Distortion", 2, 8768))
                s_DefaultChannels.Add(New Channel(8771, "TDD C", "Phase C Total Demand Distortion", 3, 8768))
                s_DefaultChannels.Add(New Channel(8778, "TDD All", "All Phase Total Demand Distortion", 10, 8768))
                s_DefaultChannels.Add(New Channel(8779, "TDD Avg LN", "Avg LN Total Demand Distortion", 11, 8768))

                ' I RMS Peak Demand
                s_DefaultChannels.Add(New Channel(8784, "I RMS Peak Demand", "Peak Demand Current", 37, 8192))
                ' These are children of 8784, which is offset 592, 592 / 16 = 37. All is 8794 and
                ' Avg LN is 8795.
                s_DefaultChannels.Add(New Channel(8785, "I RMS Peak Demand A", "Phase A Peak Demand Current", 1, 8784))
                ' Peak Demand B is 8784 + 2 = 8786.
                s_DefaultChannels.Add(New Channel(8786, "I RMS Peak Demand B", "Phase B Peak Demand Current", 2, 8784))
                ' Peak Demand C is 8784 + 3 = 8787.
                s_DefaultChannels.Add(New Channel(8787, "I RMS Peak Demand C", "Phase C Peak Demand Current", 3, 8784))

                ' No N, R or Net entries are listed here, so 8788 to 8793 are empty before All.
                s_DefaultChannels.Add(New Channel(8794, "I RMS Peak Demand All", "All Phase Peak Demand Current", 10, 8784))
                s_DefaultChannels.Add(New Channel(8795, "I RMS Peak Demand Avg LN", "Avg LN Peak Demand Current", 11, 8784))

                ' I Total THD Normalized to RMS

                s_DefaultChannels.Add(New Channel(8864, "I THD RMS", "Total THD Normalized to RMS", 42, 8192))
                ' These are children of 8864, which is offset 672, 672 / 16 = 42. This matches the
                ' voltage group 4768.
                s_DefaultChannels.Add(New Channel(8865, "I THD RMS A", "Phase A Total THD Normalized to RMS", 1, 8864))
                ' THD RMS B is 8864 + 2 = 8866.
                s_DefaultChannels.Add(New Channel(8866, "I THD RMS B", "Phase B Total THD Normalized to RMS", 2, 8864))
                ' THD RMS C is 8864 + 3 = 8867.
                s_DefaultChannels.Add(New Channel(8867, "I THD RMS C", "Phase C Total THD Normalized to RMS", 3, 8864))
                ' THD RMS N is 8864 + 7 = 8871.
                s_DefaultChannels.Add(New Channel(8871, "I THD RMS N", "Neutral Current Total THD Normalized to RMS", 7, 8864))

                ' THD RMS All is 8864 + 10 = 8874, after the unused 8872 and 8873.
                s_DefaultChannels.Add(New Channel(8874, "I THD RMS All", "All Phase Total THD Normalized to RMS", 10, 8864))
                ' THD RMS Avg LN is 8864 + 11 = 8875.
                s_DefaultChannels.Add(New Channel(8875, "I THD RMS Avg LN", "Avg LN Total THD Normalized to RMS", 11, 8864))

                ' I Total Odd THD Normalized to RMS
                s_DefaultChannels.Add(New Channel(8880, "I THD RMS Odd", "Total Odd THD Normalized to RMS", 43, 8192))
                ' These are children of 8880, which is offset 688, 688 / 16 = 43. All is 8890.
                s_DefaultChannels.Add(New Channel(8881, "I THD RMS Odd A", "Phase A Total Odd THD Normalized to RMS", 1, 8880))
                ' Odd B is 8880 + 2 = 8882.
                s_DefaultChannels.Add(New Channel(8882, "I THD RMS Odd B", "Phase B Total Odd THD Normalized to RMS", 2, 8880))
                ' Odd C is 8880 + 3 = 8883.
                s_DefaultChannels.Add(New Channel(8883, "I THD RMS Odd C", "Phase C Total Odd THD Normalized to RMS", 3, 8880))

                ' This group lists no N, so 8884 to 8889 are unused before All.
                s_DefaultChannels.Add(New Channel(8890, "I THD RMS Odd All", "All Phase Total Odd THD Normalized to RMS", 10, 8880))
                ' Odd Avg LN is 8880 + 11 = 8891.
                s_DefaultChannels.Add(New Channel(8891, "I THD RMS Odd Avg LN", "Avg LN Total Odd THD Normalized to RMS", 11, 8880))

                ' I Total Even THD Normalized to RMS
                s_DefaultChannels.Add(New Channel(8896, "I THD RMS Even", "Total Even THD Normalized to RMS", 44, 8192))
                ' These are children of 8896, which is offset 704, 704 / 16 = 44. All is 8906.
                s_DefaultChannels.Add(New Channel(8897, "I THD RMS Even A", "Phase A Total Even THD Normalized to RMS", 1, 8896))
                ' Even B is 8896 + 2 = 8898.
                s_DefaultChannels.Add(New Channel(8898, "I THD RMS Even B", "Phase B Total Even THD Normalized to RMS", 2, 8896))
                ' Even C is 8896 + 3 = 8899.
                s_DefaultChannels.Add(New Channel(8899, "I THD RMS Even C", "Phase C Total Even THD Normalized to RMS", 3, 8896))
                s_DefaultChannels.Add(New Channel(8906, "I THD RMS Even All", "All Phase Total Even THD Normalized to RMS", 10, 8896))
                ' Even Avg LN is 8896 + 11 = 8907.
                s_DefaultChannels.Add(New Channel(8907, "I THD RMS Even Avg LN", "Avg LN Total Even THD Normalized to RMS", 11, 8896))

                ' I Total Interharmonic Distortion
                s_DefaultChannels.Add(New Channel(8912, "I TID", "Total Interharmonic Distortion", 45, 8192))
                ' These are children of 8912, which is offset 720, 720 / 16 = 45. N is 8919.
                s_DefaultChannels.Add(New Channel(8913, "I TID A", "Phase A Total Interharmonic Distortion", 1, 8912))
                ' TID B is 8912 + 2 = 8914.
                s_DefaultChannels.Add(New Channel(8914, "I TID B", "Phase B Total Interharmonic Distortion", 2, 8912))
                ' TID C is 8912 + 3 = 8915.
                s_DefaultChannels.Add(New Channel(8915, "I TID C", "Phase C Total Interharmonic Distortion", 3, 8912))
                s_DefaultChannels.Add(New Channel(8919, "I TID N", "Neutral Current Total Interharmonic Distortion", 7, 8912))
                ' TID All is 8912 + 10 = 8922.
                s_DefaultChannels.Add(New Channel(8922, "I TID All", "All Phase Total Interharmonic Distortion", 10, 8912))
                ' TID Avg LN is 8912 + 11 = 8923.
                s_DefaultChannels.Add(New Channel(8923, "I TID Avg LN", "Avg LN Total Interharmonic Distortion", 11, 8912))

                ' I Total Interharmonic Distortion Normalized to RMS
                s_DefaultChannels.Add(New Channel(8928, "I TID RMS", "Total Interharmonic Distortion Normalized to RMS", 46, 8192))
                ' These are children of 8928, which is offset 736, 736 / 16 = 46. All is 8938.
                s_DefaultChannels.Add(New Channel(8929, "I TID RMS A", "Phase A Total Interharmonic Distortion Normalized to RMS", 1, 8928))
                ' TID RMS B is 8928 + 2 = 8930.
                s_DefaultChannels.Add(New Channel(8930, "I TID RMS B", "Phase B Total Interharmonic Distortion Normalized to RMS", 2, 8928))
                ' TID RMS C is 8928 + 3 = 8931.
                s_DefaultChannels.Add(New Channel(8931, "I TID RMS C", "Phase C Total Interharmonic Distortion Normalized to RMS", 3, 8928))
                ' TID RMS N is 8928 + 7 = 8935.
                s_DefaultChannels.Add(New Channel(8935, "I TID RMS N", "Neutral Current Total Interharmonic Distortion Normalized to RMS", 7, 8928))
                s_DefaultChannels.Add(New Channel(8938, "I TID RMS All", "All Phase Total Interharmonic Distortion Normalized to RMS", 10, 8928))
                ' TID RMS Avg LN is 8928 + 11 = 8939.
                s_DefaultChannels.Add(New Channel(8939, "I TID RMS Avg LN", "Avg LN Total Interharmonic Distortion Normalized to RMS", 11, 8928))

                ' I Interharmonic RMS 
                s_DefaultChannels.Add(New Channel(8944, "I Interharmonic RMS", "Interharmonic RMS", 47, 8192))
                ' These are children of 8944, which is offset 752, 752 / 16 = 47. Avg LN is 8955.
                s_DefaultChannels.Add(New Channel(8945, "I Interharmonic RMS A", "Phase A Interharmonic RMS", 1, 8944))
                ' Interharmonic RMS B is 8944 + 2 = 8946.
                s_DefaultChannels.Add(New Channel(8946, "I Interharmonic RMS B", "Phase B Interharmonic RMS", 2, 8944))
                ' Interharmonic RMS C is 8944 + 3 = 8947.
                s_DefaultChannels.Add(New Channel(8947, "I Interharmonic RMS C", "Phase C Interharmonic RMS", 3, 8944))
                ' Interharmonic RMS N is 8944 + 7 = 8951.
                s_DefaultChannels.Add(New Channel(8951, "I Interharmonic RMS N", "Neutral Current Interharmonic RMS", 7, 8944))
                ' Interharmonic RMS All is 8944 + 10 = 8954.
                s_DefaultChannels.Add(New Channel(8954, "I Interharmonic RMS All", "All Phase Interharmonic RMS", 10, 8944))
                s_DefaultChannels.Add(New Channel(8955, "I Interharmonic RMS Avg LN", "Avg LN Interharmonic RMS", 11, 8944))

                'Imbalance by max deviation from average
                s_DefaultChannels.Add(New Channel(9216, "I Imbalance", "Current unbalance by max deviation from average", 64, 8192))
                ' These are children of 9216, which is offset 1024, 1024 / 16 = 64. This matches
                ' the voltage group 5120.
                s_DefaultChannels.Add(New Channel(9217, "I Imbalance A", "Phase A current imbalance by max deviation from average", 1, 9216))
                ' Imbalance B is 9216 + 2 = 9218.
                s_DefaultChannels.Add(New Channel(9218, "I Imbalance B", "Phase B current imbalance by max deviation from average", 2, 9216))
                ' Imbalance C is 9216 + 3 = 9219.
                s_DefaultChannels.Add(New Channel(9219, "I Imbalance C", "Phase C current imbalance by max deviation from average", 3, 9216))
                ' Imbalance All is 9216 + 10 = 9226, so 9220 to 9225 are empty.
                s_DefaultChannels.Add(New Channel(9226, "I Imbalance All", "Three phase voltage imbalance by max deviation from average", 10, 9216))
                ' Imbalance Avg LN is 9216 + 11 = 9227.
                s_DefaultChannels.Add(New Channel(9227, "I Imbalance Avg LN", "Avg LN voltage imbalance by max deviation from average", 11, 9216))

                'Current Phase Angle
                s_DefaultChannels.Add(New Channel(9632, "I Phase Angle", "Current Phase Angle", 90, 8192))
                ' These are children of 9632, which is offset 1440, 1440 / 16 = 90. N is 9632 + 7
                ' = 9639.
                s_DefaultChannels.Add(New Channel(9633, "I Phase Angle A", "Phase A Current Phase Angle", 1, 9632))
                ' Phase Angle B is 9632 + 2 = 9634.
                s_DefaultChannels.Add(New Channel(9634, "I Phase Angle B", "Phase B Current Phase Angle", 2, 9632))
                ' Phase Angle C is 9632 + 3 = 9635.
                s_DefaultChannels.Add(New Channel(9635, "I Phase Angle C", "Phase C Current Phase Angle", 3, 9632))
                s_DefaultChannels.Add(New Channel(9639, "I Phase Angle N", "Neutral Current Phase Angle", 7, 9632))

                'Current Harmonic Group
                s_DefaultChannels.Add(New Channel(9984, "I Harmonic Group", "Current Harmonic Group", 112, 8192))
                ' These are children of 9984, which is offset 1792, 1792 / 16 = 112. All is 9994.
                s_DefaultChannels.Add(New Channel(9985, "I Harmonic Group A", "Phase A Current Harmonic Group", 1, 9984))
                ' Harmonic Group B is 9984 + 2 = 9986.
                s_DefaultChannels.Add(New Channel(9986, "I Harmonic Group B", "Phase B Current Harmonic Group", 2, 9984))
                ' Harmonic Group C is 9984 + 3 = 9987.
                s_DefaultChannels.Add(New Channel(9987, "I Harmonic Group C", "Phase C Current Harmonic Group", 3, 9984))
                ' Harmonic Group N is 9984 + 7 = 9991.
                s_DefaultChannels.Add(New Channel(9991, "I Harmonic Group N", "Neutral Current Harmonic Group", 7, 9984))
                s_DefaultChannels.Add(New Channel(9992, "I Harmonic Group R", "Residual Current Harmonic Group", 8, 9984))
                ' Harmonic Group Net is 9984 + 9 = 9993.
                s_DefaultChannels.Add(New Channel(9993, "I Harmonic Group Net", "Net Current Harmonic Group", 9, 9984))
                ' All is the last child here; no Avg LN is listed for this group.
                s_DefaultChannels.Add(New Channel(9994, "I Harmonic Group All", "All Phase Current Harmonic Group", 10, 9984))

                'Current Harmonic Group Percent
                s_DefaultChannels.Add(New Channel(10496, "I Harmonic Group (%)", "Current Spectrum (%)", 2, 8192))
                ' These are children of 10496, which is offset 2304 like the voltage group 6400,
                ' with rank 2. A is 10497.
                s_DefaultChannels.Add(New Channel(10497, "I Harmonic Group (%) A", "Phase A Current Harmonic Group (%)", 1, 10496))
                ' Percent group B is 10496 + 2 = 10498.
                s_DefaultChannels.Add(New Channel(10498, "I Harmonic Group (%) B", "Phase B Current Harmonic Group (%)", 2, 10496))
                ' Percent group C is 10496 + 3 = 10499.
                s_DefaultChannels.Add(New Channel(10499, "I Harmonic Group (%) C", "Phase C Current Harmonic Group (%)", 3, 10496))
                ' Percent group N is 10496 + 7 = 10503.
                s_DefaultChannels.Add(New Channel(10503, "I Harmonic Group (%) N", "Neutral Current Harmonic Group (%)", 7, 10496))

                'Current Interharmonic Group
                s_DefaultChannels.Add(New Channel(10000, "I Interharmonic Group", "Current Interharmonic Group", 113, 8192))
                ' These are children of 10000, where 10000 - 8192 = 1808 and 1808 / 16 = 113. This
                ' matches the voltage group 5904.
                s_DefaultChannels.Add(New Channel(10001, "I Interharmonic Group A", "Phase A Current Interharmonic Group", 1, 10000))
                ' Interharmonic Group B is 10000 + 2 = 10002.
                s_DefaultChannels.Add(New Channel(10002, "I Interharmonic Group B", "Phase B Current Interharmonic Group", 2, 10000))
                ' Interharmonic Group C is 10000 + 3 = 10003.
                s_DefaultChannels.Add(New Channel(10003, "I Interharmonic Group C", "Phase C Current Interharmonic Group", 3, 10000))
                ' Interharmonic Group N is 10000 + 7 = 10007.
                s_DefaultChannels.Add(New Channel(10007, "I Interharmonic Group N", "Neutral Current Interharmonic Group", 7, 10000))
                s_DefaultChannels.Add(New Channel(10008, "I Interharmonic Group R", "Residual Current Interharmonic Group", 8, 10000))
                ' Interharmonic Group Net is 10000 + 9 = 10009.
                s_DefaultChannels.Add(New Channel(10009, "I Interharmonic Group Net", "Net Current Interharmonic Group", 9, 10000))
                ' Interharmonic Group All is 10000 + 10 = 10010.
                s_DefaultChannels.Add(New Channel(10010, "I Interharmonic Group All", "All Phase Current Interharmonic Group", 10, 10000))

                ' I Interharmonic Group Percent

                s_DefaultChannels.Add(New Channel(10512, "I Interharmonic Group (%)", "Current Spectrum (%)", 2, 8192))
                ' 10512 sits at offset 2320 under the current root, the same offset as the voltage
                ' group 6416, and it also has rank 2. A is 10512 + 1 = 10513.
                s_DefaultChannels.Add(New Channel(10513, "I Interharmonic Group (%) A", "Phase A Current Harmonic Group (%)", 1, 10512))
                ' Percent interharmonic B is 10512 + 2 = 10514.
                s_DefaultChannels.Add(New Channel(10514, "I Interharmonic Group (%) B", "Phase B Current Harmonic Group (%)", 2, 10512))
                ' Percent interharmonic C is 10512 + 3 = 10515.
                s_DefaultChannels.Add(New Channel(10515, "I Interharmonic Group (%) C", "Phase C Current Harmonic Group (%)", 3, 10512))
                ' Percent interharmonic N is 10512 + 7 = 10519.
                s_DefaultChannels.Add(New Channel(10519, "I Interharmonic Group (%) N", "Neutral Current Harmonic Group (%)", 7, 10512))

                ' I DC
                s_DefaultChannels.Add(New Channel(10032, "I DC", "DC Current", 115, 8192))
                ' These are children of 10032, which is offset 1840, 1840 / 16 = 115. Avg LN is
                ' 10043.
                s_DefaultChannels.Add(New Channel(10033, "I DC A", "Phase A DC Current", 1, 10032))
                ' DC B is 10032 + 2 = 10034.
                s_DefaultChannels.Add(New Channel(10034, "I DC B", "Phase B DC Current", 2, 10032))
                ' DC C is 10032 + 3 = 10035.
                s_DefaultChannels.Add(New Channel(10035, "I DC C", "Phase C DC Current", 3, 10032))
                ' DC N is 10032 + 7 = 10039.
                s_DefaultChannels.Add(New Channel(10039, "I DC N", "Neutral DC Current", 7, 10032))
                s_DefaultChannels.Add(New Channel(10040, "I DC R", "Residual DC Current", 8, 10032))
                ' DC Net is 10032 + 9 = 10041.
                s_DefaultChannels.Add(New Channel(10041, "I DC Net", "Net DC Current", 9, 10032))
                ' DC All is 10032 + 10 = 10042.
                s_DefaultChannels.Add(New Channel(10042, "I DC All", "All Phase DC Current", 10, 10032))
                s_DefaultChannels.Add(New Channel(10043, "I DC Avg LN", "Avg LN DC Current", 11, 10032))

                's I RMS 200ms
                s_DefaultChannels.Add(New Channel(10048, "I RMS 200ms", "RMS Current 200ms", 116, 8192))
                ' These are children of 10048, which is offset 1856, 1856 / 16 = 116. All is
                ' 10058.
                s_DefaultChannels.Add(New Channel(10049, "I RMS 200ms A", "Phase A RMS Current 200ms", 1, 10048))
                ' 200ms B is 10048 + 2 = 10050.
                s_DefaultChannels.Add(New Channel(10050, "I RMS 200ms B", "Phase B RMS Current 200ms", 2, 10048))
                ' 200ms C is 10048 + 3 = 10051.
                s_DefaultChannels.Add(New Channel(10051, "I RMS 200ms C", "Phase C RMS Current 200ms", 3, 10048))
                ' 200ms N is 10048 + 7 = 10055.
                s_DefaultChannels.Add(New Channel(10055, "I RMS 200ms N", "Neutral RMS Current 200ms", 7, 10048))
                s_DefaultChannels.Add(New Channel(10056, "I RMS 200ms R", "Residual RMS Current 200ms", 8, 10048))
                ' 200ms Net is 10048 + 9 = 10057.
                s_DefaultChannels.Add(New Channel(10057, "I RMS 200ms Net", "Net RMS Current 200ms", 9, 10048))
                s_DefaultChannels.Add(New Channel(10058, "I RMS 200ms All", "All Phase RMS Current 200ms", 10, 10048))
                ' 200ms Avg LN is 10048 + 11 = 10059.
                s_DefaultChannels.Add(New Channel(10059, "I RMS 200ms Avg LN", "Avg LN RMS Current 200ms", 11, 10048))

                ' New I Spectrum 4/3/2020
                s_DefaultChannels.Add(New Channel(10064, "I Spectrum (%)", "Current Spectrum (%)", 2, 8192))
                ' These are children of 10064, which is offset 1872 like the groups 5968 and
                ' 14160, with rank 2.
                s_DefaultChannels.Add(New Channel(10065, "I Spectrum (%) A", "Phase A Current Spectrum (%)", 1, 10064))
                ' Spectrum percent B is 10064 + 2 = 10066.
                s_DefaultChannels.Add(New Channel(10066, "I Spectrum (%) B", "Phase B Current Spectrum (%)", 2, 10064))
                ' Spectrum percent C is 10064 + 3 = 10067.
                s_DefaultChannels.Add(New Channel(10067, "I Spectrum (%) C", "Phase C Current Spectrum (%)", 3, 10064))
                ' Unlike the other current groups, this one lists AB, BC and CA. AB is 10064 + 4 =
                ' 10068.
                s_DefaultChannels.Add(New Channel(10068, "I Spectrum (%) AB", "Phase AB Current Spectrum (%)", 4, 10064))
                s_DefaultChannels.Add(New Channel(10069, "I Spectrum (%) BC", "Phase BC Current Spectrum (%)", 5, 10064))
                s_DefaultChannels.Add(New Channel(10070, "I Spectrum (%) CA", "Phase CA Current Spectrum (%)", 6, 10064))
                ' Neutral is 10064 + 7 = 10071, the last current entry. Its statistics copy is
                ' 268445527.
                s_DefaultChannels.Add(New Channel(10071, "I Spectrum (%) N", "Neutral Current Spectrum (%)", 7, 10064))


                'New Power Channels

                s_DefaultChannels.Add(New Channel(12288, "Power", "Power (Watts))", 3, 0))
                'Power Waveform Channel
                s_DefaultChannels.Add(New Channel(12304, "P Waveform", "Power Waveform", 1, 12288))
                ' These are children of the power waveform group 12304. The power root is 12288
                ' (&H3000) with rank 3, and 12304 - 12288 = 16 gives rank 1. All is 12314.
                s_DefaultChannels.Add(New Channel(12305, "P Waveform A", "Phase A Power Waveform", 1, 12304))
                ' Power waveform B is 12304 + 2 = 12306. In the statistics pass its parent becomes
                ' 268447760.
                s_DefaultChannels.Add(New Channel(12306, "P Waveform B", "Phase B Power Waveform", 2, 12304))
                ' Power waveform C is 12304 + 3 = 12307.
                s_DefaultChannels.Add(New Channel(12307, "P Waveform C", "Phase C Power Waveform", 3, 12304))
                ' No N, R or Net is listed, so 12308 to 12313 are unused. The copy of this entry
                ' is 268447770.
                s_DefaultChannels.Add(New Channel(12314, "P Waveform All", "All Phase Power Waveform", 10, 12304))
                'Power Spectrum
                s_DefaultChannels.Add(New Channel(12320, "P Spectrum", "Power Spectrum", 2, 12288))
                ' These are children of 12320, which is offset 32, 32 / 16 = 2. All is 12330.
                s_DefaultChannels.Add(New Channel(12321, "P Spectrum A", "Phase A Power Spectrum", 1, 12320))
                ' Power spectrum B is 12320 + 2 = 12322.
                s_DefaultChannels.Add(New Channel(12322, "P Spectrum B", "Phase B Power Spectrum", 2, 12320))
                ' Power spectrum C is 12320 + 3 = 12323.
                s_DefaultChannels.Add(New Channel(12323, "P Spectrum C", "Phase C Power Spectrum", 3, 12320))
                ' Power spectrum All is 12320 + 10 = 12330.
                s_DefaultChannels.Add(New Channel(12330, "P Spectrum All", "All Phase Power Spectrum", 10, 12320))
                'Real Power
                s_DefaultChannels.Add(New Channel(13056, "P", "Real power", 48, 12288))
                ' These are children of 13056, where 13056 - 12288 = 768 and 768 / 16 = 48. N is
                ' 13063.
                s_DefaultChannels.Add(New Channel(13057, "P A", "Phase A Real power", 1, 13056))
                ' Real power B is 13056 + 2 = 13058.
                s_DefaultChannels.Add(New Channel(13058, "P B", "Phase B Real power", 2, 13056))
                ' Real power C is 13056 + 3 = 13059.
                s_DefaultChannels.Add(New Channel(13059, "P C", "Phase C Real power", 3, 13056))
                s_DefaultChannels.Add(New Channel(13063, "P N", "Neutral Real power", 7, 13056))
                ' Real power All is 13056 + 10 = 13066.
                s_DefaultChannels.Add(New Channel(13066, "P All", "All Phase Real power", 10, 13056))
                's Reactive Power
                s_DefaultChannels.Add(New Channel(13072, "Q", "Reactive Power", 49, 12288))
                ' These are children of 13072, which is offset 784, 784 / 16 = 49. All is 13082.
                s_DefaultChannels.Add(New Channel(13073, "Q A", "Phase A Reactive Power", 1, 13072))
                ' Reactive B is 13072 + 2 = 13074.
                s_DefaultChannels.Add(New Channel(13074, "Q B", "Phase B Reactive Power", 2, 13072))
                ' Reactive C is 13072 + 3 = 13075.
                s_DefaultChannels.Add(New Channel(13075, "Q C", "Phase C Reactive Power", 3, 13072))
                ' Reactive N is 13072 + 7 = 13079.
                s_DefaultChannels.Add(New Channel(13079, "Q N", "Neutral Reactive Power", 7, 13072))
                s_DefaultChannels.Add(New Channel(13082, "Q All", "All Phase Reactive Power", 10, 13072))
                'Apparent Power
                s_DefaultChannels.Add(New Channel(13088, "S", "Apparent Power", 50, 12288))
                ' These are children of 13088, which is offset 800, 800 / 16 = 50.
                s_DefaultChannels.Add(New Channel(13089, "S A", "Phase A Apparent Power", 1, 13088))
                ' Apparent B is 13088 + 2 = 13090.
                s_DefaultChannels.Add(New Channel(13090, "S B", "Phase B Apparent Power", 2, 13088))
                ' Apparent C is 13088 + 3 = 13091.
                s_DefaultChannels.Add(New Channel(13091, "S C", "Phase C Apparent Power", 3, 13088))

                ' Apparent N is 13088 + 7 = 13095.
                s_DefaultChannels.Add(New Channel(13095, "S N", "Neutral Apparent Power", 7, 13088))

                ' Apparent All is 13088 + 10 = 13098.
                s_DefaultChannels.Add(New Channel(13098, "S All", "All Phase Apparent Power", 10, 13088))
                's Power factor
                s_DefaultChannels.Add(New Channel(13104, "PF", "Power factor", 51, 12288))
                ' These are children of 13104, which is offset 816, 816 / 16 = 51.
                s_DefaultChannels.Add(New Channel(13105, "PF A", "Phase A Power factor", 1, 13104))
                ' PF B is 13104 + 2 = 13106.
                s_DefaultChannels.Add(New Channel(13106, "PF B", "Phase B Power factor", 2, 13104))
                ' PF C is 13104 + 3 = 13107.
                s_DefaultChannels.Add(New Channel(13107, "PF C", "Phase C Power factor", 3, 13104))
                ' PF N is 13104 + 7 = 13111.
                s_DefaultChannels.Add(New Channel(13111, "PF N", "Neutral Power factor", 7, 13104))
                ' PF All is 13104 + 10 = 13114.
                s_DefaultChannels.Add(New Channel(13114, "PF All", "All Phase Power factor", 10, 13104))
                's PF Avg LN
                s_DefaultChannels.Add(New Channel(13115, "PF LN", "Avg LN Power factor", 11, 13104))
                ' Avg LL is 13104 + 12 = 13116, next to Avg LN at 13115.
                s_DefaultChannels.Add(New Channel(13116, "PF LL", "Avg LL Power factor", 12, 13104))
                'Displacement Factor 
                s_DefaultChannels.Add(New Channel(13120, "DF", "Displacement Factor", 52, 12288))
                ' These are children of 13120, which is offset 832, 832 / 16 = 52. Avg LL is
                ' 13132.
                s_DefaultChannels.Add(New Channel(13121, "DF A", "Phase A Displacement Factor", 1, 13120))
                ' DF B is 13120 + 2 = 13122.
                s_DefaultChannels.Add(New Channel(13122, "DF B", "Phase B Displacement Factor", 2, 13120))
                ' DF C is 13120 + 3 = 13123.
                s_DefaultChannels.Add(New Channel(13123, "DF C", "Phase C Displacement Factor", 3, 13120))
                ' DF N is 13120 + 7 = 13127.
                s_DefaultChannels.Add(New Channel(13127, "DF N", "Neutral Displacement Factor", 7, 13120))
                ' DF All is 13120 + 10 = 13130.
                s_DefaultChannels.Add(New Channel(13130, "DF All", "All Phase Displacement Factor", 10, 13120))
                ' DF Avg LN is 13120 + 11 = 13131.
                s_DefaultChannels.Add(New Channel(13131, "DF Avg LN", "Avg LN Displacement Factor", 11, 13120))
                s_DefaultChannels.Add(New Channel(13132, "DF Avg LL", "Avg LL Displacement Factor", 12, 13120))
                'Demand Interval Real Power
                s_DefaultChannels.Add(New Channel(13136, "P Demand", "Demand Interval Real Power", 53, 12288))
                ' These are children of 13136, which is offset 848, 848 / 16 = 53. This group
                ' lists AB to CA at 13140 to 13142.
                s_DefaultChannels.Add(New Channel(13137, "P Demand A", "Phase A Demand Interval Real Power", 1, 13136))
                ' Demand B is 13136 + 2 = 13138.
                s_DefaultChannels.Add(New Channel(13138, "P Demand B", "Phase B Demand Interval Real Power", 2, 13136))
                ' Demand C is 13136 + 3 = 13139.
                s_DefaultChannels.Add(New Channel(13139, "P Demand C", "Phase C Demand Interval Real Power", 3, 13136))
                s_DefaultChannels.Add(New Channel(13140, "P Demand AB", "Phase AB Demand Interval Real Power", 4, 13136))
                s_DefaultChannels.Add(New Channel(13141, "P Demand BC", "Phase BC Demand Interval Real Power", 5, 13136))
                s_DefaultChannels.Add(New Channel(13142, "P Demand CA", "Phase CA Demand Interval Real Power", 6, 13136))
                ' Demand N is 13136 + 7 = 13143.
                s_DefaultChannels.Add(New Channel(13143, "P Demand N", "Phase N Demand Interval Real Power", 7, 13136))
                ' Demand All is 13136 + 10 = 13146.
                s_DefaultChannels.Add(New Channel(13146, "P Demand All", "All Phase Demand Interval Real Power", 10, 13136))
                'Demand Interval Reactive Power
                s_DefaultChannels.Add(New Channel(13152, "Q Demand", "Demand Interval Reactive Power", 54, 12288))
                ' These are children of 13152, which is offset 864, 864 / 16 = 54. All is 13162.
                s_DefaultChannels.Add(New Channel(13153, "Q Demand A", "Phase A Demand Interval Reactive Power", 1, 13152))
                ' Reactive demand B is 13152 + 2 = 13154.
                s_DefaultChannels.Add(New Channel(13154, "Q Demand B", "Phase B Demand Interval Reactive Power", 2, 13152))
                s_DefaultChannels.Add(New Channel(13155, "Q Demand C", "Phase C Demand Interval Reactive Power", 3, 13152))
                ' Reactive demand AB is 13152 + 4 = 13156.
                s_DefaultChannels.Add(New Channel(13156, "Q Demand AB", "Phase AB Demand Interval Reactive Power", 4, 13152))
                s_DefaultChannels.Add(New Channel(13157, "Q Demand BC", "Phase BC Demand Interval Reactive Power", 5, 13152))
                s_DefaultChannels.Add(New Channel(13158, "Q Demand CA", "Phase CA Demand Interval Reactive Power", 6, 13152))
                ' Reactive demand N is 13152 + 7 = 13159.
                s_DefaultChannels.Add(New Channel(13159, "Q Demand N", "Neutral Phase Demand Interval Reactive Power", 7, 13152))
                s_DefaultChannels.Add(New Channel(13162, "Q Demand All", "All Phase Demand Interval Reactive Power", 10, 13152))
                'Demand Interval Apparent Power
                s_DefaultChannels.Add(New Channel(13168, "S Demand", "Demand Interval Apparent Power", 55, 12288))
                ' These are children of 13168, which is offset 880, 880 / 16 = 55. All is 13178.
                s_DefaultChannels.Add(New Channel(13169, "S Demand A", "Phase A Demand Interval Apparent Power", 1, 13168))
                ' Apparent demand B is 13168 + 2 = 13170.
                s_DefaultChannels.Add(New Channel(13170, "S Demand B", "Phase B Demand Interval Apparent Power", 2, 13168))
                s_DefaultChannels.Add(New Channel(13171, "S Demand C", "Phase C Demand Interval Apparent Power", 3, 13168))
                ' Apparent demand AB is 13168 + 4 = 13172.
                s_DefaultChannels.Add(New Channel(13172, "S Demand AB", "Phase AB Demand Interval Apparent Power", 4, 13168))
                s_DefaultChannels.Add(New Channel(13173, "S Demand BC", "Phase BC Demand Interval Apparent Power", 5, 13168))
                s_DefaultChannels.Add(New Channel(13174, "S Demand CA", "Phase CA Demand Interval Apparent Power", 6, 13168))
                ' Apparent demand N is 13168 + 7 = 13175.
                s_DefaultChannels.Add(New Channel(13175, "S Demand N", "Neutral Demand Interval Apparent Power", 7, 13168))
                ' Apparent demand All is 13168 + 10 = 13178.
                s_DefaultChannels.Add(New Channel(13178, "S Demand All", "All Phase Demand Interval Apparent Power", 10, 13168))
                'Demand Interval Distortion Factor 
                s_DefaultChannels.Add(New Channel(13184, "DF Demand", "Demand Interval Distortion Factor", 56, 12288))
                ' These are children of 13184, which is offset 896, 896 / 16 = 56. All is 13194.
                s_DefaultChannels.Add(New Channel(13185, "DF Demand A", "Phase A Demand Interval Distortion Factor", 1, 13184))
                ' DF demand B is 13184 + 2 = 13186.
                s_DefaultChannels.Add(New Channel(13186, "DF Demand B", "Phase B Demand Interval Distortion Factor", 2, 13184))
                ' DF demand C is 13184 + 3 = 13187.
                s_DefaultChannels.Add(New Channel(13187, "DF Demand C", "Phase C Demand Interval Distortion Factor", 3, 13184))
                ' No N is listed, so 13188 to 13193 are unused before All.
                s_DefaultChannels.Add(New Channel(13194, "DF Demand All", "All Phase Demand Interval Distortion Factor", 10, 13184))
                'Demand Interval Power Factor 
                s_DefaultChannels.Add(New Channel(13200, "PF Demand", "Demand Interval Power Factor", 57, 12288))
                ' These are children of 13200, which is offset 912, 912 / 16 = 57.
                s_DefaultChannels.Add(New Channel(13201, "PF Demand A", "Phase A Demand Interval Power Factor", 1, 13200))
                ' PF demand B is 13200 + 2 = 13202.
                s_DefaultChannels.Add(New Channel(13202, "PF Demand B", "Phase B Demand Interval Power Factor", 2, 13200))
                s_DefaultChannels.Add(New Channel(13203, "PF Demand C", "Phase C Demand Interval Power Factor", 3, 13200))
                ' PF demand All is 13200 + 10 = 13210.
                s_DefaultChannels.Add(New Channel(13210, "PF Demand All", "All Phase Demand Interval Power Factor", 10, 13200))
                'Predicted Active Power for Demand Interval
                s_DefaultChannels.Add(New Channel(13216, "P Pred Demand", "Predicted Active Power for Demand Interval", 58, 12288))
                ' These are children of 13216, which is offset 928, 928 / 16 = 58.
                s_DefaultChannels.Add(New Channel(13217, "P Pred Demand A", "Phase A Predicted Active Power for Demand Interval", 1, 13216))
                ' Predicted active B is 13216 + 2 = 13218.
                s_DefaultChannels.Add(New Channel(13218, "P Pred Demand B", "Phase B Predicted Active Power for Demand Interval", 2, 13216))
                s_DefaultChannels.Add(New Channel(13219, "P Pred Demand C", "Phase C Predicted Active Power for Demand Interval", 3, 13216))
                ' Predicted active All is 13216 + 10 = 13226.
                s_DefaultChannels.Add(New Channel(13226, "P Pred Demand All", "All Phase Predicted Active Power for Demand Interval", 10, 13216))
                'Predicted Reactive Power for Demand Interval
                s_DefaultChannels.Add(New Channel(13232, "Q Pred Demand", "Predicted Reactive Power for Demand Interval", 59, 12288))
                ' These are children of 13232, which is offset 944, 944 / 16 = 59.
                s_DefaultChannels.Add(New Channel(13233, "Q Pred Demand A", "Phase A Predicted Reactive Power for Demand Interval", 1, 13232))
                ' Predicted reactive B is 13232 + 2 = 13234.
                s_DefaultChannels.Add(New Channel(13234, "Q Pred Demand B", "Phase B Predicted Reactive Power for Demand Interval", 2, 13232))
                s_DefaultChannels.Add(New Channel(13235, "Q Pred Demand C", "Phase C Predicted Reactive Power for Demand Interval", 3, 13232))
                ' Predicted reactive All is 13232 + 10 = 13242.
                s_DefaultChannels.Add(New Channel(13242, "Q Pred Demand All", "All Phase Predicted Reactive Power for Demand Interval", 10, 13232))
                'Predicted Apparent Power for Demand Interval
                s_DefaultChannels.Add(New Channel(13248, "S Pred Demand", "Predicted Apparent Power for Demand Interval", 60, 12288))
                ' These are children of 13248, which is offset 960, 960 / 16 = 60.
                s_DefaultChannels.Add(New Channel(13249, "S Pred Demand A", "Phase A Predicted Apparent Power for Demand Interval", 1, 13248))
                ' Predicted apparent B is 13248 + 2 = 13250.
                s_DefaultChannels.Add(New Channel(13250, "S Pred Demand B", "Phase B Predicted Apparent Power for Demand Interval", 2, 13248))
                s_DefaultChannels.Add(New Channel(13251, "S Pred Demand C", "Phase C Predicted Apparent Power for Demand Interval", 3, 13248))
                ' Predicted apparent All is 13248 + 10 = 13258, the last entry before the gap up
                ' to 13568.
                s_DefaultChannels.Add(New Channel(13258, "S Pred Demand All", "All Phase Predicted Apparent Power for Demand Interval", 10, 13248))
                'Active power coincident with peak reactive power demand
                s_DefaultChannels.Add(New Channel(13568, "P Coincident with Q", "Active Power Coincident with Reactive Power Demand", 80, 12288))
                ' These are children of 13568, which is offset 1280, 1280 / 16 = 80. Offsets 61 to
                ' 79, IDs 13264 to 13552, are unused.
                s_DefaultChannels.Add(New Channel(13569, "P Coincident with Q A", "Phase A Active Power Coincident with Reactive Power Demand", 1, 13568))
                ' Coincident B is 13568 + 2 = 13570.
                s_DefaultChannels.Add(New Channel(13570, "P Coincident with Q B", "Phase B Active Power Coincident with Reactive Power Demand", 2, 13568))
                s_DefaultChannels.Add(New Channel(13571, "P Coincident with Q C", "Phase C Active Power Coincident with Reactive Power Demand", 3, 13568))
                ' Coincident All is 13568 + 10 = 13578.
                s_DefaultChannels.Add(New Channel(13578, "P Coincident with Q All", "All Phase Active Power Coincident with Reactive Power Demand", 10, 13568))
                'Active power coincident with peak apparent power demand
                s_DefaultChannels.Add(New Channel(13584, "P Coincident with S", "Active Power Coincident with Apparent Power Demand", 81, 12288))
                ' These are children of 13584, which is offset 1296, 1296 / 16 = 81.
                s_DefaultChannels.Add(New Channel(13585, "P Coincident with S A", "Phase A Active Power Coincident with Apparent Power Demand", 1, 13584))
                ' P coincident with S, B is 13584 + 2 = 13586.
                s_DefaultChannels.Add(New Channel(13586, "P Coincident with S B", "Phase B Active Power Coincident with Apparent Power Demand", 2, 13584))
                s_DefaultChannels.Add(New Channel(13587, "P Coincident with S C", "Phase C Active Power Coincident with Apparent Power Demand", 3, 13584))
                ' P coincident with S, All is 13584 + 10 = 13594.
                s_DefaultChannels.Add(New Channel(13594, "P Coincident with S All", "All Phase Active Power Coincident with Apparent Power Demand", 10, 13584))
                'Reactive power coincident with peak active power demand
                s_DefaultChannels.Add(New Channel(13600, "Q Coincident with P", "Reactive Power Coincident with Active Power Demand", 82, 12288))
                ' These are children of 13600, which is offset 1312, 1312 / 16 = 82.
                s_DefaultChannels.Add(New Channel(13601, "Q Coincident with P A", "Phase A Reactive Power Coincident with Active Power Demand", 1, 13600))
                ' Q coincident with P, B is 13600 + 2 = 13602.
                s_DefaultChannels.Add(New Channel(13602, "Q Coincident with P B", "Phase B Reactive Power Coincident with Active Power Demand", 2, 13600))
                s_DefaultChannels.Add(New Channel(13603, "Q Coincident with P C", "Phase C Reactive Power Coincident with Active Power Demand", 3, 13600))
                ' Q coincident with P, All is 13600 + 10 = 13610.
                s_DefaultChannels.Add(New Channel(13610, "Q Coincident with P All", "All Phase Reactive Power Coincident with Active Power Demand", 10, 13600))
                'Reactive power coincident with peak apparent power demand
                s_DefaultChannels.Add(New Channel(13616, "Q Coincident with S", "Reactive Power Coincident with Apparent Power Demand", 83, 12288))
                ' These are children of 13616, which is offset 1328, 1328 / 16 = 83.
                s_DefaultChannels.Add(New Channel(13617, "Q Coincident with S A", "Phase A Reactive Power Coincident with Apparent Power Demand", 1, 13616))
                ' Q coincident with S, B is 13616 + 2 = 13618.
                s_DefaultChannels.Add(New Channel(13618, "Q Coincident with S B", "Phase B Reactive Power Coincident with Apparent Power Demand", 2, 13616))
                s_DefaultChannels.Add(New Channel(13619, "Q Coincident with S C", "Phase C Reactive Power Coincident with Apparent Power Demand", 3, 13616))
                ' Q coincident with S, All is 13616 + 10 = 13626.
                s_DefaultChannels.Add(New Channel(13626, "Q Coincident with S All", "All Phase Reactive Power Coincident with Apparent Power Demand", 10, 13616))
                'True power factor coincident with peak real power demand
                s_DefaultChannels.Add(New Channel(13632, "PF Coincident with P", "True Power Factor Coincident with Active Power Demand", 84, 12288))
                ' These are children of 13632, which is offset 1344, 1344 / 16 = 84.
                s_DefaultChannels.Add(New Channel(13633, "PF Coincident with P A", "Phase A True Power Factor Coincident with Active Power Demand", 1, 13632))
                ' PF coincident with P, B is 13632 + 2 = 13634.
                s_DefaultChannels.Add(New Channel(13634, "PF Coincident with P B", "Phase B True Power Factor Coincident with Active Power Demand", 2, 13632))
                s_DefaultChannels.Add(New Channel(13635, "PF Coincident with P C", "Phase C True Power Factor Coincident with Active Power Demand", 3, 13632))
                ' PF coincident with P, All is 13632 + 10 = 13642.
                s_DefaultChannels.Add(New Channel(13642, "PF Coincident with P All", "All Phase True Power Factor Coincident with Active Power Demand", 10, 13632))
                'True power factor coincident with peak reactive power demand
                s_DefaultChannels.Add(New Channel(13648, "PF Coincident with Q", "True Power Factor Coincident with Reactive Power Demand", 85, 12288))
                ' These are children of 13648, which is offset 1360, 1360 / 16 = 85.
                s_DefaultChannels.Add(New Channel(13649, "PF Coincident with Q A", "Phase A True Power Factor Coincident with Reactive Power Demand", 1, 13648))
                ' PF coincident with Q, B is 13648 + 2 = 13650.
                s_DefaultChannels.Add(New Channel(13650, "PF Coincident with Q B", "Phase B True Power Factor Coincident with Reactive Power Demand", 2, 13648))
                s_DefaultChannels.Add(New Channel(13651, "PF Coincident with Q C", "Phase C True Power Factor Coincident with Reactive Power Demand", 3, 13648))
                ' PF coincident with Q, All is 13648 + 10 = 13658.
                s_DefaultChannels.Add(New Channel(13658, "PF Coincident with Q All", "All Phase True Power Factor Coincident with Reactive Power Demand", 10, 13648))
                'Apparent power coincident with peak active power demand
                s_DefaultChannels.Add(New Channel(13664, "S Coincident with P", "Apparent Power Coincident with Active Power Demand", 86, 12288))
                ' These are children of 13664, which is offset 1376, 1376 / 16 = 86.
                s_DefaultChannels.Add(New Channel(13665, "S Coincident with P A", "Phase A Apparent Power Coincident with Active Power Demand", 1, 13664))
                ' S coincident with P, B is 13664 + 2 = 13666.
                s_DefaultChannels.Add(New Channel(13666, "S Coincident with P B", "Phase B Apparent Power Coincident with Active Power Demand", 2, 13664))
                s_DefaultChannels.Add(New Channel(13667, "S Coincident with P C", "Phase C Apparent Power Coincident with Active Power Demand", 3, 13664))
                ' S coincident with P, All is 13664 + 10 = 13674.
                s_DefaultChannels.Add(New Channel(13674, "S Coincident with P All", "All Phase Apparent Power Coincident with Active Power Demand", 10, 13664))
                'Apparent power coincident with peak reactive power demand 
                s_DefaultChannels.Add(New Channel(13680, "S Coincident with Q", "Apparent Power coincident with Reactive Power Demand", 87, 12288))
                ' These are children of 13680, which is offset 1392, 1392 / 16 = 87.
                s_DefaultChannels.Add(New Channel(13681, "S Coincident with Q A", "Phase A Apparent Power coincident with Reactive Power Demand", 1, 13680))
                ' S coincident with Q, B is 13680 + 2 = 13682.
                s_DefaultChannels.Add(New Channel(13682, "S Coincident with Q B", "Phase B Apparent Power coincident with Reactive Power Demand", 2, 13680))
                s_DefaultChannels.Add(New Channel(13683, "S Coincident with Q C", "Phase C Apparent Power coincident with Reactive Power Demand", 3, 13680))
                ' S coincident with Q, All is 13680 + 10 = 13690.
                s_DefaultChannels.Add(New Channel(13690, "S Coincident with Q All", "All Phase Apparent Power coincident with Reactive Power Demand", 10, 13680))
                'Distortion Factor Coincident with S
                s_DefaultChannels.Add(New Channel(13696, "DF Coincident with S", "Distortion Factor Coincident with S demand", 88, 12288))
                ' These are children of 13696, which is offset 1408, 1408 / 16 = 88.
                s_DefaultChannels.Add(New Channel(13697, "DF Coincident with S A", "Phase A Distortion Factor Coincident with S demand", 1, 13696))
                ' DF coincident B is 13696 + 2 = 13698.
                s_DefaultChannels.Add(New Channel(13698, "DF Coincident with S B", "Phase B Distortion Factor Coincident with S demand", 2, 13696))
                s_DefaultChannels.Add(New Channel(13699, "DF Coincident with S C", "Phase C Distortion Factor Coincident with S demand", 3, 13696))
                ' DF coincident All is 13696 + 10 = 13706.
                s_DefaultChannels.Add(New Channel(13706, "DF Coincident with S All", "All Phase Distortion Factor Coincident with S demand", 10, 13696))
                'Power Factor Coincident with S
                s_DefaultChannels.Add(New Channel(13712, "PF Coincident with S", "Power Factor Coincident with S demand", 89, 12288))
                ' These are children of 13712, which is offset 1424, 1424 / 16 = 89.
                s_DefaultChannels.Add(New Channel(13713, "PF Coincident with S A", "Phase A Power Factor Coincident with S demand", 1, 13712))
                ' PF coincident with S, B is 13712 + 2 = 13714.
                s_DefaultChannels.Add(New Channel(13714, "PF Coincident with S B", "Phase B Power Factor Coincident with S demand", 2, 13712))
                s_DefaultChannels.Add(New Channel(13715, "PF Coincident with S C", "Phase C Power Factor Coincident with S demand", 3, 13712))
                ' PF coincident with S, All is 13712 + 10 = 13722.
                s_DefaultChannels.Add(New Channel(13722, "PF Coincident with S All", "All Phase Power Factor Coincident with S demand", 10, 13712))
                'Power angle at Fundamental Frequency
                s_DefaultChannels.Add(New Channel(13728, "Power Angle Fund", "Power Angle at Fundamental Frequency", 90, 12288))
                ' These are children of 13728, which is offset 1440, 1440 / 16 = 90, matching the
                ' voltage and current phase angle groups. AB is 13732.
                s_DefaultChannels.Add(New Channel(13729, "Power Angle Fund A", "Phase A Power Angle at Fundamental Frequency", 1, 13728))
                ' Power angle B is 13728 + 2 = 13730.
                s_DefaultChannels.Add(New Channel(13730, "Power Angle Fund B", "Phase B Power Angle at Fundamental Frequency", 2, 13728))
                s_DefaultChannels.Add(New Channel(13731, "Power Angle Fund C", "Phase C Power Angle at Fundamental Frequency", 3, 13728))
                s_DefaultChannels.Add(New Channel(13732, "Power Angle Fund AB", "Phase AB Power Angle at Fundamental Frequency", 4, 13728))
                s_DefaultChannels.Add(New Channel(13733, "Power Angle Fund BC", "Phase BC Power Angle at Fundamental Frequency", 5, 13728))
                s_DefaultChannels.Add(New Channel(13734, "Power Angle Fund CA", "Phase CA Power Angle at Fundamental Frequency", 6, 13728))
                ' Power angle N is 13728 + 7 = 13735.
                s_DefaultChannels.Add(New Channel(13735, "Power Angle Fund N", "Neutral Power Angle at Fundamental Frequency", 7, 13728))
                ' Power angle All is 13728 + 10 = 13738.
                s_DefaultChannels.Add(New Channel(13738, "Power Angle Fund All", "All Phase Power Angle at Fundamental Frequency", 10, 13728))
                'Reactive power at Fundamental Frequency
                s_DefaultChannels.Add(New Channel(13744, "Q Fund", "Reactive Power at Fundamental Frequency", 91, 12288))
                ' These are children of 13744, which is offset 1456, 1456 / 16 = 91.
                s_DefaultChannels.Add(New Channel(13745, "Q Fund A", "Phase A Reactive Power at Fundamental Frequency", 1, 13744))
                ' Fundamental reactive B is 13744 + 2 = 13746.
                s_DefaultChannels.Add(New Channel(13746, "Q Fund B", "Phase B Reactive Power at Fundamental Frequency", 2, 13744))
                s_DefaultChannels.Add(New Channel(13747, "Q Fund C", "Phase C Reactive Power at Fundamental Frequency", 3, 13744))
                ' Fundamental reactive N is 13744 + 7 = 13751.
                s_DefaultChannels.Add(New Channel(13751, "Q Fund N", "Neutral Reactive Power at Fundamental Frequency", 7, 13744))
                ' Fundamental reactive All is 13744 + 10 = 13754.
                s_DefaultChannels.Add(New Channel(13754, "Q Fund All", "All Phase Reactive Power at Fundamental Frequency", 10, 13744))
                'Apparent Power at Fundamental Frequency
                s_DefaultChannels.Add(New Channel(13760, "S Fund", "Apparent Power at Fundamental Frequency", 92, 12288))
                ' These are children of 13760, which is offset 1472, 1472 / 16 = 92.
                s_DefaultChannels.Add(New Channel(13761, "S Fund A", "Phase A Apparent Power at Fundamental Frequency", 1, 13760))
                ' Fundamental apparent B is 13760 + 2 = 13762.
                s_DefaultChannels.Add(New Channel(13762, "S Fund B", "Phase B Apparent Power at Fundamental Frequency", 2, 13760))
                s_DefaultChannels.Add(New Channel(13763, "S Fund C", "Phase C Apparent Power at Fundamental Frequency", 3, 13760))
                ' Fundamental apparent N is 13760 + 7 = 13767.
                s_DefaultChannels.Add(New Channel(13767, "S Fund N", "Neutral Apparent Power at Fundamental Frequency", 7, 13760))
                ' Fundamental apparent All is 13760 + 10 = 13770.
                s_DefaultChannels.Add(New Channel(13770, "S Fund All", "All Phase Apparent Power at Fundamental Frequency", 10, 13760))
                'True Power Factor (IEEE Vector Calculation) 
                s_DefaultChannels.Add(New Channel(13776, "PF Vector", "True Power Factor (IEEE Vector Calculation))", 93, 12288))
                ' These are children of 13776, which is offset 1488, 1488 / 16 = 93.
                s_DefaultChannels.Add(New Channel(13777, "PF Vector A", "Phase A True Power Factor (IEEE Vector Calculation))", 1, 13776))
                ' Vector PF B is 13776 + 2 = 13778.
                s_DefaultChannels.Add(New Channel(13778, "PF Vector B", "Phase B True Power Factor (IEEE Vector Calculation))", 2, 13776))
                s_DefaultChannels.Add(New Channel(13779, "PF Vector C", "Phase C True Power Factor (IEEE Vector Calculation))", 3, 13776))
                ' Vector PF All is 13776 + 10 = 13786.
                s_DefaultChannels.Add(New Channel(13786, "PF Vector All", "All Phase True Power Factor (IEEE Vector Calculation))", 10, 13776))
                'Displacement Power Factor (IEEE Vector Calculation)
                s_DefaultChannels.Add(New Channel(13792, "DF Vector", "Displacement Power Factor (IEEE Vector Calculation))", 94, 12288))
                ' These are children of 13792, which is offset 1504, 1504 / 16 = 94.
                s_DefaultChannels.Add(New Channel(13793, "DF Vector A", "Phase A Displacement Power Factor (IEEE Vector Calculation))", 1, 13792))
                ' Vector DF B is 13792 + 2 = 13794.
                s_DefaultChannels.Add(New Channel(13794, "DF Vector B", "Phase B Displacement Power Factor (IEEE Vector Calculation))", 2, 13792))
                s_DefaultChannels.Add(New Channel(13795, "DF Vector C", "Phase C Displacement Power Factor (IEEE Vector Calculation))", 3, 13792))
                ' Vector DF All is 13792 + 10 = 13802.
                s_DefaultChannels.Add(New Channel(13802, "DF Vector All", "All Phase Displacement Power Factor (IEEE Vector Calculation))", 10, 13792))
                'Apparent Power (IEEE Vector Calculations)
                s_DefaultChannels.Add(New Channel(13808, "S Vector", "Apparent Power (IEEE Vector Calculations))", 95, 12288))
                ' These are children of 13808, which is offset 1520, 1520 / 16 = 95.
                s_DefaultChannels.Add(New Channel(13809, "S Vector A", "Phase A Apparent Power (IEEE Vector Calculations))", 1, 13808))
                ' Vector S B is 13808 + 2 = 13810.
                s_DefaultChannels.Add(New Channel(13810, "S Vector B", "Phase B Apparent Power (IEEE Vector Calculations))", 2, 13808))
                s_DefaultChannels.Add(New Channel(13811, "S Vector C", "Phase C Apparent Power (IEEE Vector Calculations))", 3, 13808))
                ' Vector S All is 13808 + 10 = 13818.
                s_DefaultChannels.Add(New Channel(13818, "S Vector All", "All Phase Apparent Power (IEEE Vector Calculations))", 10, 13808))
                'Apparent Power for Fundamental Frequency (IEEE Vector Calculations)
                s_DefaultChannels.Add(New Channel(13824, "S VectorFund", "Apparent Power for Fundamental Frequency (IEEE Vector Calculations))", 96, 12288))
                ' These are children of 13824, which is offset 1536, 1536 / 16 = 96.
                s_DefaultChannels.Add(New Channel(13825, "S VectorFund A", "Phase A Apparent Power for Fundamental Frequency (IEEE Vector Calculations))", 1, 13824))
                ' Vector fundamental B is 13824 + 2 = 13826.
                s_DefaultChannels.Add(New Channel(13826, "S VectorFund B", "Phase B Apparent Power for Fundamental Frequency (IEEE Vector Calculations))", 2, 13824))
                s_DefaultChannels.Add(New Channel(13827, "S VectorFund C", "Phase C Apparent Power for Fundamental Frequency (IEEE Vector Calculations))", 3, 13824))
                ' Vector fundamental All is 13824 + 10 = 13834.
                s_DefaultChannels.Add(New Channel(13834, "S VectorFund All", "All Phase Apparent Power for Fundamental Frequency (IEEE Vector Calculations))", 10, 13824))
                'True Power Factor (IEEE Arithmetic Calculations)
                s_DefaultChannels.Add(New Channel(13840, "PF Arith", "True Power Factor (IEEE Arithmetic Calculations))", 97, 12288))
                ' These are children of 13840, which is offset 1552, 1552 / 16 = 97.
                s_DefaultChannels.Add(New Channel(13841, "PF Arith A", "Phase A True Power Factor (IEEE Arithmetic Calculations))", 1, 13840))
                ' Arithmetic PF B is 13840 + 2 = 13842.
                s_DefaultChannels.Add(New Channel(13842, "PF Arith B", "Phase B True Power Factor (IEEE Arithmetic Calculations))", 2, 13840))
                s_DefaultChannels.Add(New Channel(13843, "PF Arith C", "Phase C True Power Factor (IEEE Arithmetic Calculations))", 3, 13840))
                ' Arithmetic PF All is 13840 + 10 = 13850.
                s_DefaultChannels.Add(New Channel(13850, "PF Arith All", "All Phase True Power Factor (IEEE Arithmetic Calculations))", 10, 13840))
                'Displacement Power Factor (IEEE Arithmetic Calculations)
                s_DefaultChannels.Add(New Channel(13856, "DF Arith", "Displacement Power Factor (IEEE Arithmetic Calculations))", 98, 12288))
                ' These are children of 13856, which is offset 1568, 1568 / 16 = 98.
                s_DefaultChannels.Add(New Channel(13857, "DF Arith A", "Phase A Displacement Power Factor (IEEE Arithmetic Calculations))", 1, 13856))
                ' Arithmetic DF B is 13856 + 2 = 13858.
                s_DefaultChannels.Add(New Channel(13858, "DF Arith B", "Phase B Displacement Power Factor (IEEE Arithmetic Calculations))", 2, 13856))
                s_DefaultChannels.Add(New Channel(13859, "DF Arith C", "Phase C Displacement Power Factor (IEEE Arithmetic Calculations))", 3, 13856))
                ' Arithmetic DF All is 13856 + 10 = 13866.
                s_DefaultChannels.Add(New Channel(13866, "DF Arith All", "All Phase Displacement Power Factor (IEEE Arithmetic Calculations))", 10, 13856))
                'Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations)
                s_DefaultChannels.Add(New Channel(13872, "S Arith", "Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 99, 12288))
                ' These are children of 13872, which is offset 1584, 1584 / 16 = 99.
                s_DefaultChannels.Add(New Channel(13873, "S Arith A", "Phase A Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 1, 13872))
                ' Arithmetic S B is 13872 + 2 = 13874.
                s_DefaultChannels.Add(New Channel(13874, "S Arith B", "Phase B Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 2, 13872))
                s_DefaultChannels.Add(New Channel(13875, "S Arith C", "Phase C Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 3, 13872))
                ' Arithmetic S All is 13872 + 10 = 13882.
                s_DefaultChannels.Add(New Channel(13882, "S Arith All", "All Phase Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 10, 13872))
                'Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations)
                s_DefaultChannels.Add(New Channel(13888, "S ArithFund", "Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 100, 12288))
                ' These are children of 13888, which is offset 1600, 1600 / 16 = 100.
                s_DefaultChannels.Add(New Channel(13889, "S ArithFund A", "Phase A Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 1, 13888))
                ' Arithmetic fundamental B is 13888 + 2 = 13890.
                s_DefaultChannels.Add(New Channel(13890, "S ArithFund B", "Phase B Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 2, 13888))
                s_DefaultChannels.Add(New Channel(13891, "S ArithFund C", "Phase C Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 3, 13888))
                ' Arithmetic fundamental All is 13888 + 10 = 13898.
                s_DefaultChannels.Add(New Channel(13898, "S ArithFund All", "All Phase Apparent Power for Fundamental Frequency (IEEE Arithmetic Calculations))", 10, 13888))
                'Net Harmonic Active Power
                s_DefaultChannels.Add(New Channel(13904, "P Harmonic", "Net Harmonic Active Power", 101, 12288))
                ' These are children of 13904, which is offset 1616, 1616 / 16 = 101. N is 13911.
                s_DefaultChannels.Add(New Channel(13905, "P Harmonic A", "Phase A Net Harmonic Active Power", 1, 13904))
                ' Harmonic active B is 13904 + 2 = 13906.
                s_DefaultChannels.Add(New Channel(13906, "P Harmonic B", "Phase B Net Harmonic Active Power", 2, 13904))
                s_DefaultChannels.Add(New Channel(13907, "P Harmonic C", "Phase C Net Harmonic Active Power", 3, 13904))
                s_DefaultChannels.Add(New Channel(13911, "P Harmonic N", "Neutral Net Harmonic Active Power", 7, 13904))
                ' Harmonic active All is 13904 + 10 = 13914.
                s_DefaultChannels.Add(New Channel(13914, "P Harmonic All", "All Phase Net Harmonic Active Power", 10, 13904))
                'Arithmetic Sum Harmonic Active Power
                s_DefaultChannels.Add(New Channel(13920, "P Harmonic Unsigned", "Arithmetic Sum Harmonic Active Power", 102, 12288))
                ' These are children of 13920, which is offset 1632, 1632 / 16 = 102.
                s_DefaultChannels.Add(New Channel(13921, "P Harmonic Unsigned A", "Phase A Arithmetic Sum Harmonic Active Power", 1, 13920))
                ' Unsigned harmonic B is 13920 + 2 = 13922.
                s_DefaultChannels.Add(New Channel(13922, "P Harmonic Unsigned B", "Phase B Arithmetic Sum Harmonic Active Power", 2, 13920))
                s_DefaultChannels.Add(New Channel(13923, "P Harmonic Unsigned C", "Phase C Arithmetic Sum Harmonic Active Power", 3, 13920))
                ' Unsigned harmonic N is 13920 + 7 = 13927.
                s_DefaultChannels.Add(New Channel(13927, "P Harmonic Unsigned N", "Neutral Arithmetic Sum Harmonic Active Power", 7, 13920))
                ' Unsigned harmonic All is 13920 + 10 = 13930. Offsets 103 to 111 under the power
                ' root hold no groups.
                s_DefaultChannels.Add(New Channel(13930, "P Harmonic Unsigned All", "All Phase Arithmetic Sum Harmonic Active Power", 10, 13920))
                'Power Harmonic Group
                s_DefaultChannels.Add(New Channel(14080, "P Harmonic Group", "Power Harmonic Group", 112, 12288))
                ' These are children of 14080, which is offset 1792, 1792 / 16 = 112. This matches
                ' the harmonic groups 5888 and 9984.
                s_DefaultChannels.Add(New Channel(14081, "P Harmonic Group A", "Phase A Power Harmonic Group", 1, 14080))
                ' Power harmonic group B is 14080 + 2 = 14082.
                s_DefaultChannels.Add(New Channel(14082, "P Harmonic Group B", "Phase B Power Harmonic Group", 2, 14080))
                s_DefaultChannels.Add(New Channel(14083, "P Harmonic Group C", "Phase C Power Harmonic Group", 3, 14080))
                ' Power harmonic group All is 14080 + 10 = 14090.
                s_DefaultChannels.Add(New Channel(14090, "P Harmonic Group All", "All Phase Power Harmonic Group", 10, 14080))
                'Power Interharmonic Group
                s_DefaultChannels.Add(New Channel(14096, "P Interharmonic Group", "Power Interharmonic Group", 113, 12288))
                ' These are children of 14096, which is offset 1808, 1808 / 16 = 113.
                s_DefaultChannels.Add(New Channel(14097, "P Interharmonic Group A", "Phase A Power Interharmonic Group", 1, 14096))
                ' Power interharmonic B is 14096 + 2 = 14098.
                s_DefaultChannels.Add(New Channel(14098, "P Interharmonic Group B", "Phase B Power Interharmonic Group", 2, 14096))
                s_DefaultChannels.Add(New Channel(14099, "P Interharmonic Group C", "Phase C Power Interharmonic Group", 3, 14096))
                ' Power interharmonic All is 14096 + 10 = 14106.
                s_DefaultChannels.Add(New Channel(14106, "P Interharmonic Group All", "All Phase Power Interharmonic Group", 10, 14096))
                'Power Spectrum Percent
                s_DefaultChannels.Add(New Channel(14160, "P Spectrum (%)", "Power Spectrum (%)", 2, 12288))
                ' These are children of 14160, which is offset 1872, with rank 2 like the other
                ' percent spectrum groups.
                s_DefaultChannels.Add(New Channel(14161, "P Spectrum (%) A", "Phase A Power Spectrum (%)", 1, 14160))
                ' Power spectrum percent B is 14160 + 2 = 14162.
                s_DefaultChannels.Add(New Channel(14162, "P Spectrum (%) B", "Phase B Power Spectrum (%)", 2, 14160))
                s_DefaultChannels.Add(New Channel(14163, "P Spectrum (%) C", "Phase C Power Spectrum (%)", 3, 14160))
                ' Power spectrum percent AB is 14160 + 4 = 14164. Like the current group 10064, it
                ' lists the line-to-line codes.
                s_DefaultChannels.Add(New Channel(14164, "P Spectrum (%) AB", "Phase AB Power Spectrum (%)", 4, 14160))
                s_DefaultChannels.Add(New Channel(14165, "P Spectrum (%) BC", "Phase BC Power Spectrum (%)", 5, 14160))
                s_DefaultChannels.Add(New Channel(14166, "P Spectrum (%) CA", "Phase CA Power Spectrum (%)", 6, 14160))
                ' Power spectrum percent N is 14160 + 7 = 14167.
                s_DefaultChannels.Add(New Channel(14167, "P Spectrum (%) N", "Neutral Power Spectrum (%)", 7, 14160))
                ' Lagging Power Factor
                s_DefaultChannels.Add(New Channel(14288, "PF Lag", "Lagging Power Factor", 125, 12288))
                ' These are children of 14288, which is offset 2000, 2000 / 16 = 125.
                s_DefaultChannels.Add(New Channel(14289, "PF Lag A", "Phase A Lagging Power Factor", 1, 14288))
                ' Lagging PF B is 14288 + 2 = 14290.
                s_DefaultChannels.Add(New Channel(14290, "PF Lag B", "Phase B Lagging Power Factor", 2, 14288))
                s_DefaultChannels.Add(New Channel(14291, "PF Lag C", "Phase C Lagging Power Factor", 3, 14288))
                ' Lagging PF All is 14288 + 10 = 14298.
                s_DefaultChannels.Add(New Channel(14298, "PF Lag All", "All Phase Lagging Power Factor", 10, 14288))
                ' Leading Power Factor 
                s_DefaultChannels.Add(New Channel(14304, "PF Lead", "Leading Power Factor", 126, 12288))
                ' These are children of 14304, which is offset 2016, 2016 / 16 = 126.
                s_DefaultChannels.Add(New Channel(14305, "PF Lead A", "Phase A Leading Power Factor", 1, 14304))
                ' Leading PF B is 14304 + 2 = 14306.
                s_DefaultChannels.Add(New Channel(14306, "PF Lead B", "Phase B Leading Power Factor", 2, 14304))
                s_DefaultChannels.Add(New Channel(14307, "PF Lead C", "Phase C Leading Power Factor", 3, 14304))
                ' Leading PF All is 14304 + 10 = 14314.
                s_DefaultChannels.Add(New Channel(14314, "PF Lead All", "All Phase Leading Power Factor", 10, 14304))
                'Real Power at Fundamental Frequency
                s_DefaultChannels.Add(New Channel(14320, "P Fund", "Real Power at Fundamental Frequency", 127, 12288))
                ' These are children of 14320, which is offset 2032, 2032 / 16 = 127. N is 14327
                ' and All is 14330.
                s_DefaultChannels.Add(New Channel(14321, "P Fund A", "Phase A Real Power at Fundamental Frequency", 1, 14320))
                ' Fundamental real B is 14320 + 2 = 14322. Offset 2032 is the last 16-step slot
                ' below 2048.
                s_DefaultChannels.Add(New Channel(14322, "P Fund B", "Phase B Real Power at Fundamental Frequency", 2, 14320))
                s_DefaultChannels.Add(New Channel(14323, "P Fund C", "Phase C Real Power at Fundamental Frequency", 3, 14320))
                s_DefaultChannels.Add(New Channel(14327, "P Fund N", "Neutral Real Power at Fundamental Frequency", 7, 14320))
                s_DefaultChannels.Add(New Channel(14330, "P Fund All", "All Phase Real Power at Fundamental Frequency", 10, 14320))

                ' Temperature channels.
                s_DefaultChannels.Add(New Channel(16384, "Temperature", "Temperature (°C))", 4, 0))
                ' The temperature root is 16384 (&H4000) with rank 4. Its single group is 16384 +
                ' 16 = 16400, with rank 1 and no children.
                s_DefaultChannels.Add(New Channel(16400, "Temperature (t))", "Instantaneous Temperature", 1, 16384))

                ' Energy channels.
                s_DefaultChannels.Add(New Channel(20480, "Energy", "Energy (watt-hours))", 5, 0))
                'Real Power Integrated Net
                s_DefaultChannels.Add(New Channel(21520, "P Integrated", "Real Power Integrated, Net", 65, 20480))
                ' The energy root is 20480 (&H5000) with rank 5. These are children of 21520,
                ' where 21520 - 20480 = 1040 and 1040 / 16 = 65. All is 21530.
                s_DefaultChannels.Add(New Channel(21521, "P Integrated A", "Phase A Real Power Integrated, Net", 1, 21520))
                ' Integrated net B is 21520 + 2 = 21522.
                s_DefaultChannels.Add(New Channel(21522, "P Integrated B", "Phase B Real Power Integrated, Net", 2, 21520))
                s_DefaultChannels.Add(New Channel(21523, "P Integrated C", "Phase C Real Power Integrated, Net", 3, 21520))
                ' Integrated net N is 21520 + 7 = 21527.
                s_DefaultChannels.Add(New Channel(21527, "P Integrated N", "Neutral Real Power Integrated, Net", 7, 21520))
                s_DefaultChannels.Add(New Channel(21530, "P Integrated All", "All Phase Real Power Integrated, Net", 10, 21520))
                'Real Power Integrated Into Load
                s_DefaultChannels.Add(New Channel(21536, "P Integrated Pos", "Real Power Integrated, Into Load", 66, 20480))
                ' These are children of 21536, which is offset 1056, 1056 / 16 = 66.
                s_DefaultChannels.Add(New Channel(21537, "P Integrated Pos A", "Phase A Real Power Integrated, Into Load", 1, 21536))
                ' Integrated into-load B is 21536 + 2 = 21538.
                s_DefaultChannels.Add(New Channel(21538, "P Integrated Pos B", "Phase B Real Power Integrated, Into Load", 2, 21536))
                s_DefaultChannels.Add(New Channel(21539, "P Integrated Pos C", "Phase C Real Power Integrated, Into Load", 3, 21536))
                ' Integrated into-load N is 21536 + 7 = 21543.
                s_DefaultChannels.Add(New Channel(21543, "P Integrated Pos N", "Neutral Real Power Integrated, Into Load", 7, 21536))
                ' Integrated into-load All is 21536 + 10 = 21546.
                s_DefaultChannels.Add(New Channel(21546, "P Integrated Pos All", "All Phase Real Power Integrated, Into Load", 10, 21536))
                'Real Power Integrated Out of Load
                s_DefaultChannels.Add(New Channel(21552, "P Integrated Neg", "Real Power Integrated, Out of Load", 67, 20480))
                ' These are children of 21552, which is offset 1072, 1072 / 16 = 67.
                s_DefaultChannels.Add(New Channel(21553, "P Integrated Neg A", "Phase A Real Power Integrated, Out of Load", 1, 21552))
                ' Integrated out-of-load B is 21552 + 2 = 21554.
                s_DefaultChannels.Add(New Channel(21554, "P Integrated Neg B", "Phase B Real Power Integrated, Out of Load", 2, 21552))
                s_DefaultChannels.Add(New Channel(21555, "P Integrated Neg C", "Phase C Real Power Integrated, Out of Load", 3, 21552))
                ' Integrated out-of-load N is 21552 + 7 = 21559.
                s_DefaultChannels.Add(New Channel(21559, "P Integrated Neg N", "Neutral Real Power Integrated, Out of Load", 7, 21552))
                ' Integrated out-of-load All is 21552 + 10 = 21562.
                s_DefaultChannels.Add(New Channel(21562, "P Integrated Neg All", "All Phase Real Power Integrated, Out of Load", 10, 21552))
                'Reactive Power Integrated Net
                s_DefaultChannels.Add(New Channel(21568, "Q Integrated", "Reactive Power Integrated, Net", 68, 20480))
                ' These are children of 21568, which is offset 1088, 1088 / 16 = 68. Net is 21568
                ' + 9 = 21577.
                s_DefaultChannels.Add(New Channel(21569, "Q Integrated A", "Phase A Reactive Power Integrated, Net", 1, 21568))
                ' Reactive integrated B is 21568 + 2 = 21570.
                s_DefaultChannels.Add(New Channel(21570, "Q Integrated B", "Phase B Reactive Power Integrated, Net", 2, 21568))
                s_DefaultChannels.Add(New Channel(21571, "Q Integrated C", "Phase C Reactive Power Integrated, Net", 3, 21568))
                ' Reactive integrated N is 21568 + 7 = 21575.
                s_DefaultChannels.Add(New Channel(21575, "Q Integrated N", "Neutral Reactive Power Integrated, Net", 7, 21568))
                s_DefaultChannels.Add(New Channel(21577, "Q Integrated Net", "Net Phase Reactive Power Integrated, Net", 9, 21568))
                ' Reactive integrated All is 21568 + 10 = 21578.
                s_DefaultChannels.Add(New Channel(21578, "Q Integrated All", "All Phase Reactive Power Integrated, Net", 10, 21568))

                'Reactive Power Integrated Into Load
                s_DefaultChannels.Add(New Channel(21584, "Q Integrated Pos", "Reactive Power Integrated, Into Load", 69, 20480))
                ' These are children of 21584, which is offset 1104, 1104 / 16 = 69.
                s_DefaultChannels.Add(New Channel(21585, "Q Integrated Pos A", "Phase A Reactive Power Integrated, Into Load", 1, 21584))
                ' Reactive into-load B is 21584 + 2 = 21586.
                s_DefaultChannels.Add(New Channel(21586, "Q Integrated Pos B", "Phase B Reactive Power Integrated, Into Load", 2, 21584))
                s_DefaultChannels.Add(New Channel(21587, "Q Integrated Pos C", "Phase C Reactive Power Integrated, Into Load", 3, 21584))
                ' Reactive into-load N is 21584 + 7 = 21591.
                s_DefaultChannels.Add(New Channel(21591, "Q Integrated Pos N", "Neutral Reactive Power Integrated, Into Load", 7, 21584))
                ' Reactive into-load All is 21584 + 10 = 21594.
                s_DefaultChannels.Add(New Channel(21594, "Q Integrated Pos All", "All Phase Reactive Power Integrated, Into Load", 10, 21584))
                'Reactive Power Integrated Out of Load
                s_DefaultChannels.Add(New Channel(21600, "Q Integrated Neg", "Reactive Power Integrated, Out of Load", 70, 20480))
                ' These are children of 21600, which is offset 1120, 1120 / 16 = 70.
                s_DefaultChannels.Add(New Channel(21601, "Q Integrated Neg A", "Phase A Reactive Power Integrated, Out of Load", 1, 21600))
                ' Reactive out-of-load B is 21600 + 2 = 21602.
                s_DefaultChannels.Add(New Channel(21602, "Q Integrated Neg B", "Phase B Reactive Power Integrated, Out of Load", 2, 21600))
                s_DefaultChannels.Add(New Channel(21603, "Q Integrated Neg C", "Phase C Reactive Power Integrated, Out of Load", 3, 21600))
                ' Reactive out-of-load N is 21600 + 7 = 21607.
                s_DefaultChannels.Add(New Channel(21607, "Q Integrated Neg N", "Neutral Reactive Power Integrated, Out of Load", 7, 21600))
                ' Reactive out-of-load All is 21600 + 10 = 21610.
                s_DefaultChannels.Add(New Channel(21610, "Q Integrated Neg All", "All Phase Reactive Power Integrated, Out of Load", 10, 21600))

                's Apparent Power Integrated Net
                s_DefaultChannels.Add(New Channel(21616, "S Integrated", "Apparent Power Integrated, Net", 71, 20480))
                ' These are children of 21616, which is offset 1136, 1136 / 16 = 71. Net is 21625.
                s_DefaultChannels.Add(New Channel(21617, "S Integrated A", "Phase A Apparent Power Integrated, Net", 1, 21616))
                ' Apparent integrated B is 21616 + 2 = 21618.
                s_DefaultChannels.Add(New Channel(21618, "S Integrated B", "Phase B Apparent Power Integrated, Net", 2, 21616))
                s_DefaultChannels.Add(New Channel(21619, "S Integrated C", "Phase C Apparent Power Integrated, Net", 3, 21616))
                ' Apparent integrated N is 21616 + 7 = 21623.
                s_DefaultChannels.Add(New Channel(21623, "S Integrated N", "Neutral Apparent Power Integrated, Net", 7, 21616))
                s_DefaultChannels.Add(New Channel(21625, "S Integrated Net", "Net Phase Apparent Power Integrated, Net", 9, 21616))
                ' This All entry, 21616 + 10 = 21626, has the largest ID among the defaults. Its
                ' statistics copy is 268457082, with parent 268457072, well below the Integer
                ' limit of 2147483647.
                s_DefaultChannels.Add(New Channel(21626, "S Integrated All", "All Phase Apparent Power Integrated, Net", 10, 21616))

                ' The copies are gathered in a separate list because adding to s_DefaultChannels
                ' inside the For Each over it would throw InvalidOperationException. Keeping them
                ' apart also means the copies are not themselves copied, so no "Stats Stats"
                ' entries appear.
                Dim statsChannels As New List(Of Channel)
                ' Every entry is copied, roots included, so the list grows from N entries to 2N.
                For Each defaultChannel As Channel In s_DefaultChannels
                    ' 268435456 is &H10000000 (bit 28). Every ID above is smaller than that, so Or
                    ' adds it: 4113 Or &H10000000 = 268439569, and its parent 4112 becomes
                    ' 268439568. A parent of 0 stays 0, so a flagged root is still a root rather
                    ' than pointing at 268435456. The name gains " Stats" and the description "
                    ' Statistics", while the rank is copied unchanged. IIf evaluates both branches
                    ' and returns Object, so the Long produced by 268435456L reaches the
                    ' constructor through implicit conversion.
                    statsChannels.Add(New Channel(defaultChannel.channelID Or 268435456, defaultChannel.channelName & " Stats", defaultChannel.description & " Statistics", defaultChannel.rank, IIf(defaultChannel.parentID = 0, 0, defaultChannel.parentID Or 268435456L)))
                Next

                ' The copies are appended after every default, so each default keeps its index.
                ' With N defaults, the copy of entry i sits at index N + i.
                s_DefaultChannels.AddRange(statsChannels)
            End If
        End Sub


#End Region
    End Class
End Namespace
