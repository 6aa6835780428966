#!/usr/bin/env bash
# Starts the servers that the vault sync tests talk to, on 127.0.0.1 only:
#   vsftpd   port 2121: FTP, and FTPS (AUTH TLS) with a self-signed certificate
#   sshd     port 2222: SFTP (internal-sftp), password and key login
#   stubs/update-server/serve.sh   port 443: HTTPS as updates.example, the stand-in update server
# Installs Debian's vsftpd and openssh-server when missing. Running it again keeps the user,
# password, keys and certificate and leaves servers that already listen alone.
# The tests read host, ports and credentials from $DIR/env.
set -euo pipefail

DIR=/tmp/heimdall-servers
SYNC_USER=heimdallsync
FTP_PORT=2121
SFTP_PORT=2222

if [ ! -x /usr/sbin/vsftpd ] || [ ! -x /usr/sbin/sshd ]; then
	apt-get update -qq
	DEBIAN_FRONTEND=noninteractive apt-get install -y -qq vsftpd openssh-server >/dev/null
fi

mkdir -p "$DIR" /var/run/vsftpd/empty /run/sshd
chmod 755 "$DIR"

if ! id "$SYNC_USER" >/dev/null 2>&1; then
	useradd -m -s /bin/bash "$SYNC_USER"
fi
SYNC_HOME=$(getent passwd "$SYNC_USER" | cut -d: -f6)

if [ ! -s "$DIR/password" ]; then
	openssl rand -hex 12 >"$DIR/password"
fi
echo "$SYNC_USER:$(cat "$DIR/password")" | chpasswd

if [ ! -s "$DIR/ftps.pem" ]; then
	openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1" \
		-keyout "$DIR/ftps.key" -out "$DIR/ftps.pem" 2>/dev/null
fi
[ -s "$DIR/ssh_host_ed25519_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$DIR/ssh_host_ed25519_key"
[ -s "$DIR/client_key" ] || ssh-keygen -q -t ed25519 -N '' -f "$DIR/client_key"
chmod 600 "$DIR/client_key"
install -d -m 700 -o "$SYNC_USER" -g "$SYNC_USER" "$SYNC_HOME/.ssh"
install -m 600 -o "$SYNC_USER" -g "$SYNC_USER" "$DIR/client_key.pub" "$SYNC_HOME/.ssh/authorized_keys"

cat >"$DIR/vsftpd.conf" <<EOF
listen=YES
listen_ipv6=NO
listen_address=127.0.0.1
listen_port=$FTP_PORT
background=YES
anonymous_enable=NO
local_enable=YES
write_enable=YES
local_umask=022
pasv_enable=YES
pasv_address=127.0.0.1
pasv_min_port=40000
pasv_max_port=40100
ssl_enable=YES
allow_anon_ssl=NO
force_local_logins_ssl=NO
force_local_data_ssl=NO
require_ssl_reuse=NO
strict_ssl_read_eof=NO
ssl_ciphers=HIGH
rsa_cert_file=$DIR/ftps.pem
rsa_private_key_file=$DIR/ftps.key
secure_chroot_dir=/var/run/vsftpd/empty
pam_service_name=vsftpd
seccomp_sandbox=NO
isolate=NO
isolate_network=NO
EOF

cat >"$DIR/sshd_config" <<EOF
Port $SFTP_PORT
ListenAddress 127.0.0.1
HostKey $DIR/ssh_host_ed25519_key
PidFile $DIR/sshd.pid
AllowUsers $SYNC_USER
PasswordAuthentication yes
PubkeyAuthentication yes
KbdInteractiveAuthentication no
UsePAM yes
Subsystem sftp internal-sftp
ForceCommand internal-sftp
EOF

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

listening "$FTP_PORT" || /usr/sbin/vsftpd "$DIR/vsftpd.conf"
bash "$(dirname "$0")/../stubs/update-server/serve.sh"
listening "$SFTP_PORT" || /usr/sbin/sshd -f "$DIR/sshd_config"

for _ in $(seq 50); do
	listening "$FTP_PORT" && listening "$SFTP_PORT" && break
	sleep 0.1
done

cat >"$DIR/env" <<EOF
HOST=127.0.0.1
FTP_PORT=$FTP_PORT
SFTP_PORT=$SFTP_PORT
USER=$SYNC_USER
PASSWORD=$(cat "$DIR/password")
KEY=$DIR/client_key
CERT=$DIR/ftps.pem
EOF
