# DSHL update script. ModLauncherUpdate.ApplyPendingLauncherUpdate writes it beside plan.json as apply.ps1 and runs
#   powershell.exe -NoProfile -NonInteractive -ExecutionPolicy Bypass -File apply.ps1 -PlanPath <plan.json>
# The plan holds pid, restart, target, stage, files [{name, sha256}] and exe. The script waits for the launcher to exit,
# checks and copies the staged files into target, then writes result.txt or error.txt beside the plan (the next start
# reports it) and, when restart is set, starts the launcher again (a failed start goes to restart-error.txt).
# Windows PowerShell 5 compatible.
param(
    [Parameter(Mandatory = $true)][string]$PlanPath
)
$ErrorActionPreference = 'Stop'
$Dir = Split-Path -Parent $PlanPath
$Utf8 = New-Object System.Text.UTF8Encoding($false)

function Write-Outcome([string]$Name, [string]$Text) {
    [IO.File]::WriteAllText((Join-Path $Dir $Name), $Text, $Utf8)
}

# Windows can hold a file for a moment after the process that used it has ended.
function Invoke-Retry([scriptblock]$Action) {
    for ($i = 1; ; $i++) {
        try { & $Action; return } catch { if ($i -ge 10) { throw } ; Start-Sleep -Milliseconds 500 }
    }
}

try {
    $Plan = [IO.File]::ReadAllText($PlanPath) | ConvertFrom-Json
} catch {
    Write-Outcome 'error.txt' ("无法读取更新计划：" + $_.Exception.Message)
    exit 1
}
$Target = [string]$Plan.target
$Stage = [string]$Plan.stage
$Backup = Join-Path $Dir 'backup'
$Replaced = New-Object System.Collections.Generic.List[string]
$Added = New-Object System.Collections.Generic.List[string]

try {
    # Wait for the launcher that started this script to end.
    if ($Plan.pid) {
        $Running = Get-Process -Id ([int]$Plan.pid) -ErrorAction SilentlyContinue
        if ($Running -and -not $Running.WaitForExit(60000)) { throw "启动器在 60 秒内未退出，更新未应用。" }
    }
    # The staged files must still be the ones verified before the restart.
    foreach ($File in $Plan.files) {
        $Name = [string]$File.name
        if ($Name -notmatch '^[A-Za-z0-9 _.\-]+$' -or $Name -eq '.' -or $Name -eq '..') { throw "更新计划包含非法文件名：${Name}" }
        $Source = Join-Path $Stage $Name
        if (-not (Test-Path -LiteralPath $Source -PathType Leaf)) { throw "更新文件缺失：${Name}" }
        if ((Get-FileHash -LiteralPath $Source -Algorithm SHA256).Hash -ne ([string]$File.sha256).ToUpperInvariant()) { throw "更新文件校验失败：${Name}" }
    }
    New-Item -ItemType Directory -Force -Path $Backup | Out-Null
    foreach ($File in $Plan.files) {
        $Name = [string]$File.name
        $Destination = Join-Path $Target $Name
        if (Test-Path -LiteralPath $Destination -PathType Leaf) {
            Invoke-Retry { Copy-Item -LiteralPath $Destination -Destination (Join-Path $Backup $Name) -Force }
            $Replaced.Add($Name)
        } else {
            $Added.Add($Name)
        }
        Invoke-Retry { Copy-Item -LiteralPath (Join-Path $Stage $Name) -Destination $Destination -Force }
    }
    Write-Outcome 'result.txt' ("已更新 " + @($Plan.files).Count + " 个文件：" + ((@($Plan.files) | ForEach-Object { $_.name }) -join ', '))
} catch {
    $Message = $_.Exception.Message
    # Put back what was already replaced and drop what was added, so the old version stays whole.
    foreach ($Name in $Replaced) {
        try { Invoke-Retry { Copy-Item -LiteralPath (Join-Path $Backup $Name) -Destination (Join-Path $Target $Name) -Force } } catch { $Message += "`r`n无法还原 ${Name}：" + $_.Exception.Message }
    }
    foreach ($Name in $Added) {
        try { Remove-Item -LiteralPath (Join-Path $Target $Name) -Force -ErrorAction SilentlyContinue } catch { }
    }
    Write-Outcome 'error.txt' ("更新未能完成，当前版本未被修改。`r`n" + $Message)
}

if ($Plan.restart) {
    try {
        Start-Process -FilePath (Join-Path $Target ([string]$Plan.exe)) -WorkingDirectory $Target | Out-Null
    } catch {
        Write-Outcome 'restart-error.txt' ("无法重新启动启动器，请手动打开。`r`n" + $_.Exception.Message)
    }
}
