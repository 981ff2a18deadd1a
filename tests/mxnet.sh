#!/usr/bin/env bash
# The direct-sending test's network: namespace frmx with dnsmasq on 127.0.0.1 for the MX and host records of the
# domains a.test and b.test (c.test has none), and an SMTP server on port 25 of each MX host.
# A veth pair inside it lets DnsClient take the namespace's resolv.conf; dnsmasq answers the worse MX of
# a.test first, so the order is the client's.
# "up DIR" starts it, with the Maildirs DIR/a and DIR/b; "down" ends it.
ns=frmx
ip netns pids $ns 2>/dev/null | xargs -r kill
ip netns del $ns 2>/dev/null
rm -rf /etc/netns/$ns
[ "$1" = up ] || exit 0
set -e
ip netns add $ns
ip -n $ns link set lo up
# an interface that is up besides lo, or LookupClient finds no name server
ip -n $ns link add frmx0 type veth peer name frmx1
ip -n $ns link set frmx0 up
ip -n $ns link set frmx1 up
mkdir -p /etc/netns/$ns
echo "nameserver 127.0.0.1" > /etc/netns/$ns/resolv.conf
ip netns exec $ns dnsmasq --no-resolv --no-hosts --listen-address=127.0.0.1 --bind-interfaces --local=/test/ \
    --mx-host=a.test,mx.a.test,20 --mx-host=a.test,backup.a.test,30 --mx-host=b.test,mx.b.test,10 \
    --host-record=mx.a.test,127.0.0.2 --host-record=backup.a.test,127.0.0.4 --host-record=mx.b.test,127.0.0.3
for d in a:2 b:3; do
    mkdir -p $2/${d%:*}/tmp $2/${d%:*}/new $2/${d%:*}/cur
    ip netns exec $ns /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.${d#*:}:25 -c aiosmtpd.handlers.Mailbox $2/${d%:*} &
done
sleep 1
