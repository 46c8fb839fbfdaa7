#!/usr/bin/env bash
# Creates in Mono's registry the key that Windows always has and EVTARO.Util reads
# (CheckFont: HKCU\Control Panel\Desktop\WindowMetrics, CaptionFont and StatusFont as LOGFONT
# binaries, here Segoe UI as on a default Windows desktop).
set -euo pipefail
csharp -e '
var lf = new byte[92];
System.BitConverter.GetBytes(-12).CopyTo(lf, 0);
System.BitConverter.GetBytes(400).CopyTo(lf, 16);
lf[23] = 1; lf[26] = 5;
System.Text.Encoding.Unicode.GetBytes("Segoe UI").CopyTo(lf, 28);
var k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Control Panel\Desktop\WindowMetrics");
k.SetValue("CaptionFont", lf); k.SetValue("StatusFont", lf); k.Close();
'
