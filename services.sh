# Starts what the program and its tests need; source it from the project's root as root:
#   . ./services.sh
# MariaDB with the login csuser (password: the DBPass constant of frmInfoDirectStart.vb) and the
# database cs2002, the ODBC driver under the name the code asks for, an X display (Xvfb) when none
# is set, and MONO_IOMAP=all so that the program's backslash paths work under Mono.
pass=$(sed -n 's/.*Const DBPass As String = "\(.*\)"/\1/p' src/frmInfoDirectStart.vb)
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb -e "CREATE DATABASE IF NOT EXISTS cs2002;
  CREATE USER IF NOT EXISTS csuser@localhost IDENTIFIED BY '$pass';
  GRANT ALL ON cs2002.* TO csuser@localhost;"
odbcinst -i -d -f stubs/odbcinst.ini >/dev/null
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -noreset >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
export MONO_IOMAP=all
