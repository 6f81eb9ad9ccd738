<?php
echo "fatoora";
