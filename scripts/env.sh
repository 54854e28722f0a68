# Sourced by scripts/test.sh and scripts/example.sh: installs what the library needs on Debian,
# builds the stand-ins of stubs/, starts MariaDB and CUPS unless they already run, and exports
# the paths and settings that the tests and the example read. Safe to run again.
set -e
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
RUN=/var/tmp/obsatix
SUDO=""; [ "$(id -u)" = 0 ] || SUDO=sudo
PKGS="mono-complete xvfb xauth unixodbc unixodbc-dev odbc-mariadb mariadb-server mariadb-client cups-daemon cups-client cups-bsd cups-core-drivers gcc make libcups2-dev"
if ! dpkg -s $PKGS >/dev/null 2>&1; then
    $SUDO apt-get update -qq
    DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -qq --no-install-recommends $PKGS >/dev/null
fi
mkdir -p "$RUN"
# odbc-mariadb registers its driver with Threading=0: unixODBC then lets Mono's finalizer thread free a
# statement handle while another thread works on the same connection, which can leave a call waiting
# for ever. Threading=2 serializes the calls on each connection, as the Windows driver manager does.
grep -q '^Threading=0' /etc/odbcinst.ini && $SUDO sed -i '/^\[MariaDB Unicode\]/,/^\[/ s/^Threading=0/Threading=2/' /etc/odbcinst.ini

# MariaDB on 127.0.0.1:3306, data directory of its own, the stand-in for the database servers.
export OBSATIX_DB_PORT=3306
if ! mariadb-admin --protocol=TCP -h127.0.0.1 -P$OBSATIX_DB_PORT -uobsatix -pobsatix ping >/dev/null 2>&1; then
    if [ ! -d "$RUN/mysql/mysql" ]; then
        mariadb-install-db --user="$(id -un)" --datadir="$RUN/mysql" --auth-root-authentication-method=socket >/dev/null
    fi
    (mariadbd --user="$(id -un)" --datadir="$RUN/mysql" --socket="$RUN/mysqld.sock" --pid-file="$RUN/mysqld.pid" \
        --bind-address=127.0.0.1 --port=$OBSATIX_DB_PORT --sql-mode=MSSQL --lower-case-table-names=1 \
        --log-error="$RUN/mysqld.log" >/dev/null 2>&1 &)
    for i in $(seq 1 60); do mariadb-admin --socket="$RUN/mysqld.sock" ping >/dev/null 2>&1 && break; sleep 1; done
    mariadb --socket="$RUN/mysqld.sock" -e "CREATE USER IF NOT EXISTS 'obsatix'@'%' IDENTIFIED BY 'obsatix'; CREATE USER IF NOT EXISTS 'obsatix'@'localhost' IDENTIFIED BY 'obsatix'; GRANT ALL ON *.* TO 'obsatix'@'%' WITH GRANT OPTION; GRANT ALL ON *.* TO 'obsatix'@'localhost' WITH GRANT OPTION; CREATE DATABASE IF NOT EXISTS obsatix; CREATE DATABASE IF NOT EXISTS obsatix2;"
fi
export OBSATIX_ODBC="Driver=MariaDB Unicode;Server=127.0.0.1;Port=$OBSATIX_DB_PORT;Database=obsatix;User=obsatix;Password=obsatix;Option=67108864"
export OBSATIX_ODBC2="Driver=MariaDB Unicode;Server=127.0.0.1;Port=$OBSATIX_DB_PORT;Database=obsatix2;User=obsatix;Password=obsatix;Option=67108864"

# CUPS with two file: queues, the printers of the printing jobs.
grep -q '^FileDevice Yes' /etc/cups/cups-files.conf || echo 'FileDevice Yes' | $SUDO tee -a /etc/cups/cups-files.conf >/dev/null
if ! lpstat -r 2>/dev/null | grep -q 'is running'; then
    $SUDO cupsd
    for i in $(seq 1 30); do lpstat -r 2>/dev/null | grep -q 'is running' && break; sleep 1; done
fi
export OBSATIX_PRINTER_DIR="$RUN/printers"
mkdir -p "$OBSATIX_PRINTER_DIR"; chmod 777 "$OBSATIX_PRINTER_DIR"
# A "-m raw" queue with a file: device writes nothing (no filter runs): this driver passes the job's
# bytes unchanged through gziptoany (cups-core-drivers) into the file.
printf '%s\n' '*PPD-Adobe: "4.3"' '*NickName: "ObsaTix raw file"' '*cupsFilter: "application/vnd.cups-raw 0 gziptoany"' \
    '*cupsFilter: "application/octet-stream 0 gziptoany"' '*cupsFilter: "text/plain 0 gziptoany"' > "$RUN/rawfile.ppd"
for q in ObsaTixA ObsaTixB; do
    if ! lpstat -p $q >/dev/null 2>&1 || ! $SUDO test -f /etc/cups/ppd/$q.ppd; then
        $SUDO lpadmin -p $q -E -v "file://$OBSATIX_PRINTER_DIR/$q.out" -P "$RUN/rawfile.ppd"
    fi
done

# The stand-ins of stubs/ for Windows pieces: native libraries (winspool.drv, ODBCCP32.DLL) on the
# library path under the names Mono probes, commands (rundll32, schtasks) on the PATH.
make -s -C "$ROOT/stubs/native"
case ":${LD_LIBRARY_PATH:-}:" in *":$ROOT/stubs/native:"*) ;; *) export LD_LIBRARY_PATH="$ROOT/stubs/native${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" ;; esac
case ":$PATH:" in *":$ROOT/stubs/cmd:"*) ;; *) export PATH="$ROOT/stubs/cmd:$PATH" ;; esac
export OBSATIX_SCHTASKS_FILE="$RUN/schtasks.tasks"

export MONO_IOMAP=all
