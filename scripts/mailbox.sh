#!/usr/bin/env bash
# The IMAP server of the mail module (Dovecot, scripts/dovecot.conf) with a fresh test mailbox: user admin@localhost,
# password obrivia-mail (db/conf/09_mail.sql); INBOX holds 3 messages (the last unread, the second with an attachment),
# folder Archive 1 (sent from a -0500 zone). A previous run is stopped first.
set -euo pipefail
cd "$(dirname "$0")/.."
m=/tmp/obrivia-mail
pid=$(cat $m/run/master.pid 2>/dev/null || true)
if [ -n "$pid" ] && kill "$pid" 2>/dev/null; then while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done; fi
rm -rf $m && mkdir -p $m/admin/Maildir
echo "admin@localhost:obrivia-mail:65534:65534::$m/admin" >$m/users

# msg FOLDER(.Name, or empty for INBOX) FLAGS(S = seen, empty = new) DATE: the message on stdin, dated DATE (internal date).
msg() {
  local d=$m/admin/Maildir/$1 f=$(date -d "$3" +%s).obrivia
  mkdir -p $d/cur $d/new $d/tmp
  if [ -n "$2" ]; then f=$d/cur/$f:2,$2; else f=$d/new/$f; fi
  sed 's/$/\r/' >"$f"
  touch -d "$3" "$f"
}
msg "" S "2025-03-03 09:00Z" <<'EOF'
From: Alice Martin <alice@obrivia.local>
To: admin@localhost
Subject: Holiday calendar 2025
Date: Mon, 03 Mar 2025 09:00:00 +0000
Message-ID: <holidays-2025@obrivia.local>
Content-Type: text/plain; charset=utf-8

The holiday calendar for 2025 is ready. Please choose your days before April.
EOF
msg "" S "2025-03-31 17:30Z" <<'EOF'
From: Bob Stone <bob@payroll.example>
To: admin@localhost
Subject: Payroll of March
Date: Mon, 31 Mar 2025 17:30:00 +0000
Message-ID: <payroll-march@payroll.example>
MIME-Version: 1.0
Content-Type: multipart/mixed; boundary="b1"

--b1
Content-Type: text/plain; charset=utf-8

Your payslip of March is attached.
--b1
Content-Type: text/plain; name="payslip.txt"
Content-Disposition: attachment; filename="payslip.txt"
Content-Transfer-Encoding: base64

TmV0IHBheTogMSwwMDAuMDAgRVVS
--b1--
EOF
msg "" "" "2025-04-15 08:15Z" <<'EOF'
From: Carol White <carol@training.example>
To: admin@localhost
Subject: Welcome to the safety course
Date: Tue, 15 Apr 2025 08:15:00 +0000
Message-ID: <course-welcome@training.example>
MIME-Version: 1.0
Content-Type: multipart/alternative; boundary="b2"

--b2
Content-Type: text/plain; charset=utf-8

The safety course starts on Monday at 9.
--b2
Content-Type: text/html; charset=utf-8

<p>The <b>safety course</b> starts on Monday at 9.</p>
--b2--
EOF
msg .Archive S "2024-12-02 04:30Z" <<'EOF'
From: Alice Martin <alice@obrivia.local>
To: admin@localhost
Subject: Christmas lunch
Date: Sun, 01 Dec 2024 23:30:00 -0500
Message-ID: <christmas-2024@obrivia.local>
Content-Type: text/plain; charset=utf-8

The Christmas lunch is on the 20th.
EOF
echo Archive >$m/admin/Maildir/subscriptions
chown -R 65534:65534 $m/admin
dovecot -c scripts/dovecot.conf
