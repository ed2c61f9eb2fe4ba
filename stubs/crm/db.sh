# Stand-in for the company CRM database server: a local MariaDB holding the sugarcrm schema and sample rows.
# Source this file, then call start_crm_db: starts MariaDB when it is not running and loads schema and rows
# (both safe to load again). The version row offers out/crm/RENRAVO-ESXi-Install.exe (built here with mcs).
start_crm_db() {
    local root; root="$(cd "$(dirname "${BASH_SOURCE[0]}")/../.." && pwd)"
    if ! mysqladmin ping >/dev/null 2>&1; then
        service mariadb start >/dev/null || return 1
    fi
    mkdir -p "$root/out/crm"
    mcs -nologo -out:"$root/out/crm/RENRAVO-ESXi-Install.exe" "$root/stubs/crm/UpdateInstaller.cs" || return 1
    mysql < "$root/003_QuanoVo/sql/sugarcrm.sql" || return 1
    mysql -e "SET @update_url = 'file://$root/out/crm/RENRAVO-ESXi-Install.exe'; SOURCE $root/stubs/crm/sample-rows.sql;"
}
